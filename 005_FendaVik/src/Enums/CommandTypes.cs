/*
 * Lists 16-bit command codes; each command class passes one to its base constructor, for example
 * Status uses 0x5A95.
 */
using System;

namespace FendaVik.Enums
{
    public enum CommandTypes : UInt16
    {
        /// <summary>
        /// Each 0xD9xx Get code here has a Set partner with the same low byte under 0xD5, for
        /// example 0xD5DC and 0xD9DC.
        /// </summary>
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
        SetScheduleBlockActiveFlags = 0xA579,

        SetGroupAccessLevels = 0xA576,

        SetNtpConfig = 0xD5CC,
        GetNtpConfig = 0xD9CC,

        TransactionPackage = 0xED7D,
        SetCredential = 0xA5CD,
        GetTransaction = 0xED9D,
        GetTransactionFromSequence = 0xF0F1,

        SetNetworkConfig = 0xD5EC,
        GetNetworkConfig = 0xD9EC,

        SetRTC = 0xD5CD,
        GetRTC = 0xD9CD,

        /// <summary>
        /// All six status-style codes share the high byte 0x5A.
        /// </summary>
        Status = 0x5A95,
        IOCBStatus = 0x5A03,
        DoorStatus = 0x5A04,
        ScheduleStatus = 0x5A06,
        Heartbeat = 0x5AA5,
        ExtendedStatus = 0x5AE5,

        SetServerConfig = 0xD55C,
        GetServerConfig = 0xD95C,

        SetHoliday = 0xA505,
        ScheduleCardData = 0xA55D,

        ResetAntiPassback = 0xA530,

        FileUpload = 0xF0F3,

        HostLookup = 0xADAE,

        /// <summary>
        /// Door and port actions share the high byte 0xDA.
        /// </summary>
        DoorOpenClose = 0xDA0C,
        InputPortAction = 0xDA07,
        IOCBInputPortAction = 0xDA08,
        OutputPortAction = 0xDA0A,
        IOCBOutputPortAction = 0xDA0B,
       
        SetScheduleDoorMode = 0xD550,
        GetScheduleDoorMode = 0xD950,
        SetParamters = 0xD5C5,
        GetParamters = 0xD9C5,
        
        SetDeviceKey = 0xE9E9,
        GetDeviceKey = 0xE99E,
        
        Disconnect = 0x1D1D,

        WebPageEnabled = 0xE3E3,

        FormatTxn = 0xFDFD,

        DeviceReset = 0x4040,
        DeviceReboot = 0xBAB5,

        ScheduleControl = 0xA577,
        FPIControl = 0xA578,

        FTP = 0xFAFA,

        Lockdown = 0x9C9C,
    }
}
