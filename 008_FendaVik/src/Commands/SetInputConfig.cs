/*
 * Serializes the input configuration request and parses its reply. A request packs Number, a
 * 15-byte ASCII name and three single-byte settings into a 19-byte struct for Serialize. A
 * received message with DataType Response has its header skipped, and its first three bytes are
 * mapped to IsSuccess and ErrorCode. The parameterless constructor sets DataType to Request; the
 * byte-array constructor leaves it as the base constructor set it. That value decides the path
 * MapToStruct, XDeserialize and ToString take.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class For Set Input Configuration
    /// </summary>
    public class SetInputConfig : CommandBase
    {

        /// <summary>
        /// The request command code
        /// </summary>
        const CommandTypes CommandCode = CommandTypes.SET_INPUT;

        #region De Struct

        /// <summary>
        /// Struct For Reply Data
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputConfigReplyStruct
        {
            /// <summary>
            /// With Pack = 1 the reply is three bytes: a one-byte flag followed by a two-byte error
            /// code.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Boolean IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// struct For Configuring Input  
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public Byte Number;
            /// <summary>
            /// ByValArray with SizeConst 15 marshals exactly 15 inline bytes, which is why
            /// MapToStruct always builds a 15-byte array for Name.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public Byte[] Name;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedOutput;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AssignedSchedule;
            [MarshalAs(UnmanagedType.U1)]
            public Byte Mode;
        }

        #endregion

        public SetInputConfig() : base(CommandCode)
        {
            DataType = DataTypes.Request;
        }

        public SetInputConfig(byte[] data) : base(data)
        {
            // The header bytes are skipped first. The parse result is not checked, so a failed
            // parse leaves IsSuccess false and ErrorCode 0.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }


        #region Properties

        /// <summary>
        ///  Marshal- Byte
        /// </summary>
        public Byte Number { get; set; }

        /// <summary>
        /// Marshal-15 Byte Array
        /// </summary>
        public String Name { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AssignedOutput { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AssignedSchedule { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public InputTimeZoneMode Mode { get; set; }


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
                // Name is space-padded or cut to 15 characters before ASCII encoding, which gives
                // one byte per character. For example, "Lobby" becomes "Lobby" plus ten spaces,
                // and a 20-character name keeps only its first 15. A null Name throws when its
                // Length is read.
                var cmdData = new InputConfigStruct()
                {
                    Number = Number,
                    Name = Name.Length <= 15 ? Encoding.ASCII.GetBytes(Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(Name.Substring(0, 15)),
                    AssignedOutput = AssignedOutput,
                    AssignedSchedule = AssignedSchedule,
                    Mode = (Byte)Mode
                };
                return Serialize(cmdData, Marshal.SizeOf(cmdData));
            }
            // Any non-request object yields a single zero byte rather than the 19-byte struct.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var obj = new InputConfigReplyStruct();

                    var objSize = Marshal.SizeOf(obj);
                    // Fewer than three bytes after the header returns false and leaves the reply
                    // properties unchanged; bytes after the third are ignored.
                    if (data.Length < objSize)
                        return false;

                    byte[] dataArray = new byte[objSize];
                    for (int i = 0; i < objSize; i++)
                    {
                        dataArray[i] = data[i];
                    }

                    // Boxing lets Deserialize replace the value through the ref parameter, after
                    // which it is unboxed back into obj.
                    var retStruct = (object)obj;
                    Deserialize(ref dataArray, dataArray.Length, obj.GetType(), ref retStruct);

                    obj = (InputConfigReplyStruct)retStruct;

                    MapToAttributs(obj);

                    return true;
                }

                else return true;
            }
            catch (Exception ex)
            {
                // Exceptions are printed to the console and turned into a false result instead of
                // escaping the constructor.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        private void MapToAttributs(InputConfigReplyStruct replyStruct)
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
