using FendaVik.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Set Device Config
    /// Command Code -0xD5DC
    /// </summary>
    public class SetDeviceConfig : CommandBase
    {
        /// <summary>
        /// Constructor
        /// | Field | Type  | Size (Bytes) | Notes |
        /// | ----- | ---   | ---- | -------------- |
        /// |  Command Code | uint32  | 4 | Command Code  (0xD5DC)    |
        /// </summary>
        public SetDeviceConfig() : base(CommandTypes.SetDeviceConfig)
        {
            DataType = DataTypes.Request;
            doorConfigs = new System.Collections.Generic.List<DoorConfig>();
        }
        public SetDeviceConfig(byte[] data) : base(data)
        {
            doorConfigs = new System.Collections.Generic.List<DoorConfig>();
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// The device address should be >= 1 ( Cant be 0 )
        /// </summary>
        public int DeviceRecId { get; set; }
        /// <summary>
        /// Meaningful name e.g. ‘5 Door Lift Interface 1’, maximum of 32 characters.
        /// </summary>
        public string DeviceName { get; set; }
        /// <summary>
        /// Zero when not in use
        /// </summary>
        public int ServerID { get; set; }
        /// <summary>
        /// TRUE = standalone mode, FALSE = server mode
        /// </summary>
        public bool MaintanaceMode { get; set; }
        /// <summary>
        /// Stand Alone = 0, Server = 1
        /// </summary>
        public OperationModes OperationMode { get; set; }
        /// <summary>
        /// 9788 reader installed = 1, 9788 reader not install = 0
        /// </summary>
        public byte BiometricType { get; set; }
        /// <summary>
        /// TRUE = Controller set up for Handheld, Allow Anti Passback Reset Button , Reboot of the device will default all doors to ‘Normal’.
        /// FALSE = Not set as Handheld Mode
        /// </summary>
        public bool Handheld { get; set; }
        public bool FireActive { get; set; }
        public bool TamperActive { get; set; }
        /// <summary>
        /// TCP = 1, UDP = 0
        /// </summary>
        public CommunicationProtocols CommunicationProtocol { get; set; }
        public WeigandFormats WeigandOutFormat { get; set; }
        public bool Encryption { get; set; }
        /// <summary>
        /// Bitmapped
        /// </summary>
        public byte ActiveDoors { get; set; }
        /// <summary>
        /// Must be less than or equal to previous field Len
        /// </summary>
        public byte NumberOfDoors { get; set; }
        public List<DoorConfig> doorConfigs { get; private set; }

        #region ResponseProperties
        /// <summary>
        /// Represents Response Struct Data
        /// </summary>
        public bool IsSuccess { get; set; }
        /// <summary>
        /// Represents Response Struct Data
        /// </summary>
        public UInt16 ErrorCode { get; set; }
        #endregion
        #region StructsDefinitions
        /// <summary>
        /// Command struct Request
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DeviceConfigStruct
        {
            [MarshalAs(UnmanagedType.U4)]
            public Int32 ControllerAddress;
            [MarshalAs(UnmanagedType.U4)]
            public Int32 DeviceRecId;
            [MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = 32)]
            public byte[] DeviceName;
            [MarshalAs(UnmanagedType.U4)]
            public Int32 ServerID;
            [MarshalAs(UnmanagedType.U1)]
            public bool MaintanaceMode;
            [MarshalAs(UnmanagedType.U1)]
            public byte OperationMode;
            [MarshalAs(UnmanagedType.U1)]
            public byte BiometricType;
            [MarshalAs(UnmanagedType.U1)]
            public bool Handheld;
            [MarshalAs(UnmanagedType.U1)]
            public bool FireActive;
            [MarshalAs(UnmanagedType.U1)]
            public bool TamperActive;
            [MarshalAs(UnmanagedType.U1)]
            public byte CommunicationProtocol;
            [MarshalAs(UnmanagedType.U1)]
            public byte WeigandOutFormat;
            [MarshalAs(UnmanagedType.U1)]
            public bool Encryption;
            [MarshalAs(UnmanagedType.U1)]
            public byte ActiveDoors;
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfDoors;
        }
        /// <summary>
        /// Command struct for Reply
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DeviceConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
        #endregion
        /// <summary>
        /// Convert attributes to Struct
        /// </summary>
        /// <returns>data</returns>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // Create the struct
                var _data = new DeviceConfigStruct
                {
                    ControllerAddress = (int)ControllerAddress,
                    DeviceRecId = DeviceRecId,
                    DeviceName = Encoding.ASCII.GetBytes(DeviceName.PadRight(32, ' ')),
                    ServerID = ServerID,
                    MaintanaceMode = MaintanaceMode,
                    OperationMode = (byte)OperationMode,
                    BiometricType = BiometricType,
                    Handheld = Handheld,
                    FireActive = FireActive,
                    TamperActive = TamperActive,
                    CommunicationProtocol = (byte)CommunicationProtocol,
                    WeigandOutFormat = (byte)WeigandOutFormat,
                    Encryption = Encryption,
                    ActiveDoors = ActiveDoors,
                    NumberOfDoors = NumberOfDoors
                };

                // Calculate total packet size
                var dataSize = Marshal.SizeOf(_data);
                var currentData = Serialize(_data, dataSize);
                foreach (var DoorConfig in doorConfigs)
                {
                    currentData = currentData.Concat(DoorConfig.MapToStruct()).ToArray();
                }
                return currentData;
            }
            return new byte[1] { 0 };

        }
        /// <summary>
        /// Convert Data to struture
        /// </summary>
        /// <param name="data">bytes data</param>
        /// <returns>true success false fail</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var replyStruct = new DeviceConfigReplyStruct();
                    var replyStructSize = Marshal.SizeOf(replyStruct);

                    if (data.Length < replyStructSize)
                        return false;

                    byte[] replyStructData = new byte[replyStructSize];
                    for (int i = 0; i < replyStructSize; i++)
                        replyStructData[i] = data[i];

                    Object obj = replyStruct;
                    Deserialize(ref replyStructData, replyStructData.Length, replyStruct.GetType(), ref obj);
                    replyStruct = (DeviceConfigReplyStruct)obj;

                    // Assign Attributes
                    MapToAttributs(replyStruct);
                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Mapping data to Attributes
        /// </summary>
        /// <param name="replyStruct"></param>
        private void MapToAttributs(DeviceConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        public override string ToString()
        {
            var result = new StringBuilder();
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
                result.AppendLine($"{DataType.ToString()}");
            if (DataType == DataTypes.Response)
            {
                result.AppendLine($"\t {nameof(IsSuccess)}: {IsSuccess}");
                result.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                result.AppendLine($"\t Controller Address: {ControllerAddress}");
                result.AppendLine($"\t Device Name: {DeviceName}");
                result.AppendLine($"\t Number Of Doors: {NumberOfDoors}");
                result.AppendLine($"\t Active Of Doors: {ActiveDoors}");
            }

            return result.ToString();
        }
    }
}
