using System;

namespace FendaVik.Enums
{
    public enum CommandTypes : UInt16
    {
        SetDeviceConfig = 0xD5DC,
        GetDeviceConfig = 0xD9DC,
        SetPanelConfig = 0xD51F,
        SetInputConfig = 0xD50D,
        SetOutputConfig = 0xD52A,
        SetIOCBInputConfig = 0xD518,
        SetIOCBOutputConfig = 0xD519,
        SetReaderConfig = 0xD51A,
        SetDoorConfig = 0xD515,
        SetSchedule = 0xA575,
        SetNtpConfig = 0xD5CC,
        GetNtpConfig = 0xD9CC,
        TransactionPackage = 0xED7D,
        SetCredential = 0xA5CD,
        GetTransaction = 0xED9D,
        GetTransactionFromSequence = 0xF0F1,

        /// <summary>
        ///  Data Format:
        ///     Byte 00 => NetworkEnable
        ///     Byte 01 => Reserved
        ///     Byte 02 => CommunicationProtocol
        ///     Byte 03 => PortNumber(MSB)
        ///     Byte 04 => Reserved
        /// </summary>
        SetNetworkConfig = 0xD5EC,

        /// <summary>
        ///  Data Format:
        ///     Byte 00 => NetworkEnable
        ///     Byte 01 => Reserved
        ///     Byte 02 => CommunicationProtocol
        ///     Byte 03 => PortNumber(MSB)
        ///     Byte 04 => Reserved
        /// </summary>
        GetNetworkConfig = 0xD9EC,

        SetRTC = 0xD5CD,
        GetRTC = 0xD9CD,

        /// <summary>
        ///  Data Format:
        ///     Byte 00 => General Status Parameter  1 (Default 0)
        ///     Byte 01 => General Status Parameter  2 (Default 0)
        ///     Byte 02 => Door 01 Status            (Default 0)
        ///     Byte 03 => Door 02 Status            (Default 0)
        ///     Byte 04 => Reserved                  (Default 0)
        ///     Byte 05 => Reserved                  (Default 0)
        /// </summary>
        Status = 0x5A95,

        DoorStatus = 0x5A04,

        /// <summary>
        ///  Data Format:
        ///     Byte 00 => LSB
        ///     Byte 01 => MSB
        /// </summary>
        Heartbeat = 0x5AA5,

        ExtendedStatus = 0x5AE5,
        SetServerConfig = 0xD55C,
        GetServerConfig = 0xD95C,
        SetHoliday = 0xA505,
        ScheduleCardData = 0xA55D,
        FileUpload = 0xF0F3,

        /// <summary>
        /// Set Config or Set Auto-Discover (If URL is not available)
        /// Byte 00: 0x01 Autodiscover ON, 0x07 Autodiscover OFF, 0x06 Discover once.
        /// Byte 01: Prefered Client port, Default 0x14 (20),
        /// </summary>
        HostLookup = 0xADAE,

        DoorOpenClose = 0xDA0C,
        OutputPortAction = 0xDA0A,
        SetScheduleDoorMode = 0xD550,
        GetScheduleDoorMode = 0xD950,
        SetParamters = 0xD5C5,
        GetParamters = 0xD9C5,
        SetDeviceKey = 0xE9E9,
        GetDeviceKey = 0xE99E,
        Disconnect = 0x1D1D,

        /// <summary>
        /// Enable and disable the Web
        /// 
        /// Data Format:
        ///     Byte 00: TransactionUpdateEnabled.
        ///     Byte 01: URLValidate.
        ///     Byte 02: URLLength.
        ///     Byte 03: Port.
        ///     Byte 04: Reserved.
        /// </summary>
        WebPageEnabled = 0xE3E3,

        FormatTxn = 0xFDFD,
    }
}
