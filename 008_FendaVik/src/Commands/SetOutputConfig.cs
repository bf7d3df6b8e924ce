/*
 * Serializes the output configuration request and parses its reply. A request object packs Number,
 * a 15-byte ASCII name and AssignedSchedule into a 17-byte struct and passes it to Serialize. A
 * message built from bytes drops its header and, when DataType is Response, copies its first three
 * bytes into IsSuccess and ErrorCode. DataType chooses the branch in MapToStruct, XDeserialize and
 * ToString.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class For Set Output Configuration
    /// </summary>
    public class SetOutputConfig : CommandBase
    {
        /// <summary>
        /// The request command code
        /// </summary>
        const CommandTypes CommandCode = CommandTypes.SET_OUTPUT;

        #region De Struct

        /// <summary>
        /// Struct For Reply Data
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputConfigReplyStruct
        {
            /// <summary>
            /// Packed to three bytes: a one-byte flag, then a two-byte error code with no gap.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Boolean IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// struct For Configuring Output  
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public Byte Number;
            /// <summary>
            /// SizeConst 15 makes the name field exactly 15 bytes inline, so the request body is 1
            /// + 15 + 1 = 17 bytes.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public Byte[] Name;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedSchedule;
        }

        #endregion

        public SetOutputConfig() : base(CommandCode)
        {
            DataType = DataTypes.Request;
        }

        public SetOutputConfig(byte[] data) : base(data)
        {
            // Header bytes are removed before parsing. A false result from XDeserialize is not
            // acted on, leaving the reply properties at their defaults.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties

        /// <summary>
        ///  Marshal- Byte
        /// </summary>
        public Byte Number { get; set; }

        /// <summary>
        /// Marshal- 15 Byte Array
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AssignedSchedule { get; set; }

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
                // The name is padded with spaces or truncated to 15 characters before ASCII
                // encoding. For example, "Bell" becomes "Bell" plus eleven spaces. A null Name
                // throws at its Length check.
                var cmdData = new OutputConfigStruct()
                {
                    Number = Number,
                    Name = Name.Length <= 15 ? Encoding.ASCII.GetBytes(Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(Name.Substring(0, 15)),
                    AssignedSchedule = AssignedSchedule

                };
                return Serialize(cmdData, Marshal.SizeOf(cmdData));
            }
            // Objects that are not requests send one zero byte instead of the struct.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var obj = new OutputConfigReplyStruct();

                    var objSize = Marshal.SizeOf(obj);
                    // Fewer than three payload bytes returns false without touching IsSuccess or
                    // ErrorCode; any bytes beyond the third are not read.
                    if (data.Length < objSize)
                        return false;

                    byte[] dataArray = new byte[objSize];
                    for (int i = 0; i < objSize; i++)
                    {
                        dataArray[i] = data[i];
                    }

                    // The boxed copy lets Deserialize write the parsed struct back through ref
                    // before it is unboxed.
                    var retStruct = (object)obj;
                    Deserialize(ref dataArray, dataArray.Length, obj.GetType(), ref retStruct);

                    obj = (OutputConfigReplyStruct)retStruct;

                    MapToAttributs(obj);

                    return true;
                }

                else return true;
            }
            catch (Exception ex)
            {
                // Any parsing exception is logged to the console and reported as false.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        private void MapToAttributs(OutputConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }

        public override string ToString()
        {
            var display = new StringBuilder();

            // NotSupported and Request print the DataType name, then Number and Name; Response
            // prints just IsSuccess and the error code.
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
