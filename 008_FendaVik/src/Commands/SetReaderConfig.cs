/*
 * Serializes the reader configuration request and parses its reply. For a request, Number, a
 * 15-byte ASCII name, the door, two flags, the direction, time zone settings and P3Mode are packed
 * into a 24-byte struct for Serialize. For a received message, the header is dropped and, when
 * DataType is Response, the first three bytes are mapped to IsSuccess and ErrorCode. The
 * parameterless constructor sets DataType to Request; the byte-array constructor leaves it as the
 * base constructor set it. MapToStruct, XDeserialize and ToString each branch on that value.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class For Set Reader Configuration
    /// </summary>
    public class SetReaderConfig : CommandBase
    {
        /// <summary>
        /// The request command code
        /// </summary>
        const CommandTypes CommandCode = CommandTypes.SetReaderConfig;

        #region De Structs

        /// <summary>
        /// Struct For Reply Data
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ReaderConfigReplyStruct
        {
            /// <summary>
            /// Packed to three bytes: a one-byte flag followed immediately by the two-byte error
            /// code.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Boolean IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// struct For Configuring Reader 
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ReaderConfigStruct
        {
            /// <summary>
            /// Field order is the byte order sent. Sizes are 1 + 15 + 8 single bytes, giving a
            /// 24-byte request body.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Byte Number;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public Byte[] Name;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedDoor;
            /// <summary>
            /// Booleans marshalled as U1 take one byte each: 1 for true, 0 for false.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Boolean RTE;
            [MarshalAs(UnmanagedType.U1)]
            public Boolean AntiPassback;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Direction;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedTimeZone;
            /// <summary>
            /// The time zone on and off modes each carry their enum value cast to a single byte.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Byte TimeZoneOnMode;
            [MarshalAs(UnmanagedType.U1)]
            public Byte TimeZoneOffMode;
            [MarshalAs(UnmanagedType.U1)]
            public Byte P3Mode;
        }

        #endregion


        public SetReaderConfig() : base(CommandCode)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// The header is skipped before parsing. Because the parse result is not checked, a failed
        /// parse leaves IsSuccess false and ErrorCode 0.
        /// </summary>
        public SetReaderConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte Number { get; set; }

        /// <summary>
        /// Marshal - 15 Byte Array
        /// </summary>
        public String Name { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AssignedDoor { get; set; }

        /// <summary>
        /// Marshal- Boolean
        /// </summary>
        public Boolean RTE { get; set; }

        /// <summary>
        /// Marshal- Boolean
        /// </summary>
        public Boolean AntiPassback { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte Direction { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AssignedTimeZone { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public TimeZoneMode TimeZoneOnMode { get; set; }

        /// <summary>
        /// Marshal - Byte
        /// </summary>
        public TimeZoneMode TimeZoneOffMode { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte P3Mode { get; set; }

        public Int16 P3GroupABegin { get; set; }

        public Int16 P3GroupAEnd { get; set; }


        public Int16 P3GroupBBegin { get; set; }

        public Int16 P3GroupBEnd { get; set; }

        public Byte[] ToggleTimeZones { get; set; } = new byte[0];


        /// <summary>
        /// marshal UInt8 k # 1Byte
        /// </summary>
        public Boolean IsSuccess { get; set; }
        /// <summary>
        /// marshal UInt16 k # 2Byte
        /// </summary>
        public UInt16 ErrorCode { get; set; }

        #endregion

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // Name is space-padded or cut to 15 characters and ASCII-encoded into the 15-byte
                // field. For example, "Gate" becomes "Gate" plus eleven spaces. A null Name throws
                // when Length is read.
                var cmdData = new ReaderConfigStruct()
                {
                    Number = Number,
                    Name = Name.Length <= 15 ? Encoding.ASCII.GetBytes(Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(Name.Substring(0, 15)),
                    AssignedDoor = AssignedDoor,
                    RTE = RTE,
                    AntiPassback = AntiPassback,
                    Direction = Direction,
                    AssignedTimeZone = AssignedTimeZone,
                    TimeZoneOnMode = (Byte)TimeZoneOnMode,
                    TimeZoneOffMode = (Byte)TimeZoneOffMode,
                    P3Mode = P3Mode
                };

                // Only the ten struct fields are serialized, in declaration order.
                return Serialize(cmdData, Marshal.SizeOf(cmdData));
            }
            // Any DataType other than Request returns a single zero byte instead of the struct.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var obj = new ReaderConfigReplyStruct();

                    var objSize = Marshal.SizeOf(obj);
                    // A payload shorter than three bytes returns false and leaves the reply
                    // properties untouched. Bytes past the third are ignored.
                    if (data.Length < objSize)
                        return false;

                    byte[] dataArray = new byte[objSize];
                    for (int i = 0; i < objSize; i++)
                    {
                        dataArray[i] = data[i];
                    }

                    // The struct is boxed so Deserialize can write the result back through ref,
                    // and it is then unboxed.
                    var retStruct = (object)obj;
                    Deserialize(ref dataArray, dataArray.Length, obj.GetType(), ref retStruct);

                    obj = (ReaderConfigReplyStruct)retStruct;

                    MapToAttributs(obj);

                    return true;
                }

                else return true;
            }
            catch (Exception ex)
            {
                // Parsing exceptions are printed to the console and reported as false rather than
                // propagated.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        private void MapToAttributs(ReaderConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }

        public override string ToString()
        {
            var display = new StringBuilder();

            // NotSupported and Request print the DataType name, then Number and Name; Response
            // prints only IsSuccess and the error code.
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
                display.AppendLine(DataType.ToString());
            if (DataType == DataTypes.Response)
            {
                display.AppendLine($"\t {nameof(IsSuccess)}: {IsSuccess}");
                display.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                display.AppendLine($"\t {nameof(Number)}: {Number}");
                display.AppendLine($"\t {nameof(Name)}: {Name}");
            }

            return display.ToString();
        }
    }
}
