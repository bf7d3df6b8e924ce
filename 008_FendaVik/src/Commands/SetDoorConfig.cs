using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Set Door Config
    /// Command Code = 0xD515
    /// </summary>
    public class SetDoorConfig : CommandBase
    {

        /// <summary>
        /// Constructor
        /// | Field | Type  | Size (Bytes) | Notes |
        /// | ----- | ---   | ---- | -------------- |
        /// |  Command Code | uint32  | 4 | Command Code  (0xD515)    |
        /// </summary>
        public SetDoorConfig() : base(CommandTypes.SetDoorConfig)
        {
            DataType = DataTypes.Request;
        }
        public SetDoorConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Number of a single Door
        /// Value should be >= 1 so for Door0 would be 01h
        /// </summary>
        public byte Number { get; set; }
        /// <summary>
        /// Meaningful name e.g. 'Back Door'. A total of 14 ASCII characters will be recognised. Longer names will be truncated.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Time in seconds that a door will be unlocked for (max 25 seconds)
        /// </summary>
        public byte RelayUnlockTime { get; set; }
        /// <summary>
        /// Time in seconds e.g. 1Eh = 30 seconds before ‘Held Open’ alarm happens.
        /// </summary>
        public short DoorHeldOpenTime { get; set; }
        /// <summary>
        /// Normal = 00
        /// Card & PIN = 01
        /// PIN Only = 02
        /// Card & PIN OR PIN ONLY(Anti-Passback aware) = 12
        /// Card & PIN & PIN ONLY(Anti-Passback aware) = 13
        /// PIN ONLY & Card (Anti-Passback aware) = 14
        /// </summary>
        public DoorOperationMode OperationMode { get; set; }
        /// <summary>
        /// Time in seconds. (max 25 seconds)
        /// </summary>
        public byte AccessibilityRelayUnlockTime { get; set; }
        /// <summary>
        /// Time in seconds. (max 25 seconds)
        /// </summary>
        public byte AccessibilityDoorHeldOpenTime { get; set; }
        /// <summary>
        /// Room to program the output type to be triggered by a ‘Forced Entry’ event on the door - NOT IMPLEMENTED
        /// </summary>
        public byte ForcedEntryOutput { get; set; }
        /// <summary>
        /// Room to program the output type to be triggered by a ‘Door Held Open’ event on the door - NOT IMPLEMENTED
        /// </summary>
        public byte DoorHeldOpenOutput { get; set; }
        /// <summary>
        /// First Person In Link - Group Number
        /// </summary>
        public short FPIGroupBegin { get; set; }
        /// <summary>
        /// First Person In Link - Group Number, use 0000h for no FPI link
        /// </summary>
        public short FPIGroupEnd { get; set; }
        /// <summary>
        /// (00h) = silent
        /// (01h) = With Relay activation
        /// </summary>
        public byte DualCustodySchedule { get; set; }
        /// <summary>
        /// in seconds Example 20 = 20 seconds
        /// </summary>
        public byte DualCustodyTimeout { get; set; }
        /// <summary>
        /// Normal or Only one required
        /// (00h) Normal for On Mode 
        /// (01h) Only One required will accept any Card defined as Dual Access group
        /// </summary>
        public DualCustodyMode DualCustodyOnMode { get; set; }
        public DualCustodyMode DualCustodyOffMode { get; set; }
        /// <summary>
        /// DualCustodyAnyCardGroupBegin = 0000h, DualCustodyAnyCardGroupEnd = FFFFh to allow all cards.
        /// DualCustodyAnyCardGroupBegin = FFFFh, DualCustodyAnyCardGroupEnd = 0000h to enable none.
        /// </summary>
        public short DualCustodyAnyCardGroupBegin { get; set; }
        public short DualCustodyAnyCardGroupEnd { get; set; }
        public short DualCustodySupervisorGroupBegin { get; set; }
        public short DualCustodySupervisorGroupEnd { get; set; }
        public short DualCustodyMasterGroupBegin { get; set; }
        public short DualCustodyMasterGroupEnd { get; set; }
        /// <summary>
        /// Range 0 to 99 - 0 = Disabled
        /// </summary>
        public byte AssignedTimeZone { get; set; }
        /// <summary>
        /// False - When time zone activated with shunt relay and Controller Mains fail.
        /// True  - When time zone activated with shunt relay but no emergency restrictions
        /// </summary>
        public bool TimeZoneShuntOnly { get; set; }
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
        private struct DoorConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;
            [MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = 15)]
            public byte[] Name;
            [MarshalAs(UnmanagedType.U4)]
            public int RelayUnlockTime;
            [MarshalAs(UnmanagedType.U4)]
            public int DoorHeldOpenTime;
            [MarshalAs(UnmanagedType.U4)]
            public int AccessibilityRelayUnlockTime;
            [MarshalAs(UnmanagedType.U4)]
            public int AccessibilityDoorHeldOpenTime;
            [MarshalAs(UnmanagedType.U1)]
            public byte OperationMode;
            [MarshalAs(UnmanagedType.U1)]
            public byte ForcedEntryOutput;
            [MarshalAs(UnmanagedType.U1)]
            public byte DoorHeldOpenOutput;
            [MarshalAs(UnmanagedType.U2)]
            public short FPIGroupBegin;
            [MarshalAs(UnmanagedType.U2)]
            public short FPIGroupEnd;
            [MarshalAs(UnmanagedType.U1)]
            public byte DualCustodySchedule;
            [MarshalAs(UnmanagedType.U4)]
            public int DualCustodyTimeout;
            [MarshalAs(UnmanagedType.U1)]
            public byte DualCustodyOnMode;
            [MarshalAs(UnmanagedType.U1)]
            public byte DualCustodyOffMode;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodyAnyCardGroupBegin;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodyAnyCardGroupEnd;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodySupervisorGroupBegin;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodySupervisorGroupEnd;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodyMasterGroupBegin;
            [MarshalAs(UnmanagedType.U2)]
            public short DualCustodyMasterGroupEnd;
            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedTimeZone;
            [MarshalAs(UnmanagedType.U1)]
            public bool TimeZoneShuntOnly;
        }
        /// <summary>
        /// Command struct for Reply
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DoorConfigReplyStruct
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
                var _data = new DoorConfigStruct
                {
                    Number = Number,
                    Name = Name.Length <= 15 ? Encoding.ASCII.GetBytes(Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(Name.Substring(0, 15)),
                    RelayUnlockTime = RelayUnlockTime * 1000,
                    DoorHeldOpenTime = DoorHeldOpenTime * 1000,
                    OperationMode = (byte)OperationMode,
                    AccessibilityRelayUnlockTime = AccessibilityRelayUnlockTime * 1000,
                    AccessibilityDoorHeldOpenTime = AccessibilityDoorHeldOpenTime * 1000,
                    ForcedEntryOutput = ForcedEntryOutput,
                    DoorHeldOpenOutput = DoorHeldOpenOutput,
                    FPIGroupBegin = FPIGroupBegin,
                    FPIGroupEnd = FPIGroupEnd,
                    DualCustodySchedule = DualCustodySchedule,
                    DualCustodyTimeout = DualCustodyTimeout * 1000,
                    DualCustodyOnMode = (byte)DualCustodyOnMode,
                    DualCustodyOffMode = (byte)DualCustodyOffMode,
                    DualCustodyAnyCardGroupBegin = DualCustodyAnyCardGroupBegin,
                    DualCustodyAnyCardGroupEnd = DualCustodyAnyCardGroupEnd,
                    DualCustodySupervisorGroupBegin = DualCustodySupervisorGroupBegin,
                    DualCustodySupervisorGroupEnd = DualCustodySupervisorGroupEnd,
                    DualCustodyMasterGroupBegin = DualCustodyMasterGroupBegin,
                    DualCustodyMasterGroupEnd = DualCustodyMasterGroupEnd,
                    AssignedTimeZone = AssignedTimeZone,
                    TimeZoneShuntOnly = TimeZoneShuntOnly
                };

                // Calculate total packet size
                var dataSize = Marshal.SizeOf(_data);
                return Serialize(_data, dataSize);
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
                    var replyStruct = new DoorConfigReplyStruct();
                    var replyStructSize = Marshal.SizeOf(replyStruct);

                    if (data.Length < replyStructSize)
                        return false;

                    byte[] replyStructData = new byte[replyStructSize];
                    for (int i = 0; i < replyStructSize; i++)
                        replyStructData[i] = data[i];

                    Object obj = replyStruct;
                    Deserialize(ref replyStructData, replyStructData.Length, replyStruct.GetType(), ref obj);
                    replyStruct = (DoorConfigReplyStruct)obj;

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
        private void MapToAttributs(DoorConfigReplyStruct replyStruct)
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
                result.AppendLine($"\t {nameof(Number)}: {Number}");
                result.AppendLine($"\t {nameof(Name)}: {Name}");
            }

            return result.ToString();
        }
    }
}
