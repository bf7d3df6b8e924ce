/*
 * Builds the IOCB input configuration request and reads its reply. For a request, the seven
 * byte-sized settings are copied into a packed 7-byte struct, and Serialize turns that struct into
 * the payload. For a received message, the header is skipped first; when DataType is Response, the
 * first three bytes then become IsSuccess and ErrorCode. The parameterless constructor marks the
 * object as a request, while the byte-array constructor does not set DataType itself. MapToStruct,
 * XDeserialize and ToString each pick their branch from DataType alone.
 */
namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Text;
    using Enums;

    /// <summary>
    /// Class for setting the IOCB Input Configuration
    /// </summary>
    public class SetIOCBInputConfig : CommandBase
    {
        /// <summary>
        /// The request command code
        /// </summary>
        const CommandTypes CommandCode = CommandTypes.SET_IOCBINPUT;

        #region De Struct

        /// <summary>
        /// Struct For Reply Data
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBInputConfigReplyStruct
        {
            /// <summary>
            /// Pack = 1 keeps this reply at three bytes: one byte read as a bool, then the two-byte
            /// error code directly after it with no padding.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
        /// <summary>
        /// struct For Configuring IoCB Input  
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBInputConfigStruct
        {
            /// <summary>
            /// Seven single-byte fields give a 7-byte request body, and their declared order is the
            /// byte order sent, so reordering fields changes the message.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Byte Number;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Timer;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Operation;
            [MarshalAs(UnmanagedType.U1)]
            public Byte SecondaryInput;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Output;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Mode;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedSchedule;
        }

        #endregion

        public SetIOCBInputConfig() : base(CommandCode)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// The header is dropped before parsing, and the bool from XDeserialize is not looked at. A
        /// short or unparsable reply therefore leaves IsSuccess false and ErrorCode 0.
        /// </summary>
        public SetIOCBInputConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties

        /// <summary>
        ///  Marshal- Byte
        /// </summary>
        public Byte Number { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public byte Timer { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public byte Operation { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public byte SecondaryInput { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public byte Output { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public IOCBRuleMode Mode { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public byte AssignedSchedule { get; set; }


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
                // Mode is the only property that is not already a byte, so its enum value is cast
                // down to one byte here.
                var cmdData = new IOCBInputConfigStruct()
                {
                    Number = Number,
                    Timer = Timer,
                    Operation = Operation,
                    SecondaryInput = SecondaryInput,
                    Output = Output,
                    Mode = (byte)Mode,
                    AssignedSchedule = AssignedSchedule
                };

                return Serialize(cmdData, Marshal.SizeOf(cmdData));
            }

            // Any DataType other than Request gets a one-byte array holding zero instead of the
            // struct.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var obj = new IOCBInputConfigReplyStruct();

                    var objSize = Marshal.SizeOf(obj);
                    // The reply needs at least three bytes. For example, a message holding only
                    // the header leaves an empty array after Skip, so the method returns false and
                    // the properties keep their values. Bytes past the third are never read.
                    if (data.Length < objSize)
                        return false;

                    byte[] dataArray = new byte[objSize];
                    for (int i = 0; i < objSize; i++)
                    {
                        dataArray[i] = data[i];
                    }

                    // The struct is boxed so Deserialize can hand back a filled value through the
                    // ref parameter, and it is then unboxed into obj.
                    var retStruct = (object)obj;
                    Deserialize(ref dataArray, dataArray.Length, obj.GetType(), ref retStruct);

                    obj = (IOCBInputConfigReplyStruct)retStruct;

                    MapToAttributs(obj);

                    return true;
                }

                else return true;
            }
            catch (Exception ex)
            {
                // Any exception while parsing is printed to the console and reported as false
                // rather than thrown out of the constructor.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        private void MapToAttributs(IOCBInputConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }

        public override string ToString()
        {
            var display = new StringBuilder();

            // NotSupported and Request print the DataType name followed by Number, while Response
            // prints only the reply fields.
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
            }

            return display.ToString();
        }
    }
}
