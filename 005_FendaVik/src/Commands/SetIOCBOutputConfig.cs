/*
 * Builds and parses one request/reply message pair: the request carries a number, a fixed 15-byte
 * name, a timer and an assigned schedule, and the reply carries a success flag and an error code.
 * The default constructor makes a request, which MapToStruct packs into 21 bytes. The byte-array
 * constructor hands the whole message to the base class, then XDeserialize fills IsSuccess and
 * ErrorCode only when DataType is Response. ToString prints whichever side DataType selects.
 */
using FendaVik.Utilities;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class SetIOCBOutputConfig : CommandBase
    {
        /// <summary>
        /// Request wire layout, packed with no padding: 1 + 15 + 4 + 1 = 21 bytes, and field order
        /// here is byte order on the wire, so reordering fields changes the message.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBOutputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public Byte[] Name;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 Timer;
            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedSchedule;
        }
        /// <summary>
        /// Reply layout, 3 bytes: a one-byte flag (U1, so any nonzero byte reads as true) followed
        /// by a two-byte error code.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBOutputConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }
        public SetIOCBOutputConfig() : base((Enums.CommandTypes)54553) { DataType = Enums.DataTypes.Request; }
        /// <summary>
        /// The base constructor runs first on the full array; XDeserialize gets only the bytes
        /// after HeaderSize.
        /// </summary>
        public SetIOCBOutputConfig(Byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }
        public byte Number { get; set; }
        public string Name { get; set; }
        public UInt32 Timer { get; set; }
        public byte AssignedSchedule { get; set; }
        public bool IsSuccess { get; set; }
        public UInt16 ErrorCode { get; set; }
        protected override byte[] MapToStruct()
        {
            // Only requests have a body; any other DataType yields a single zero byte.
            if (DataType == Enums.DataTypes.Request)
            {
                // Name must be non-null and is forced to exactly 15 ASCII bytes: "Pump" is sent
                // with 11 trailing spaces, and a 20-character name keeps only its first 15
                // characters. Timer is scaled by 100, so Timer = 5 goes out as 500.
                var structure = new IOCBOutputConfigStruct
                {
                    Number = this.Number,
                    Name = this.Name.Length <= 15 ? Encoding.ASCII.GetBytes(this.Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(this.Name.Substring(0,15)),
                    Timer = this.Timer * 100,
                    AssignedSchedule = AssignedSchedule
                };
                return Serialize(structure, Marshal.SizeOf(structure));
            }
            else
                return new byte[1];
        }
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Non-Response bodies are not read at all, and the method still returns true.
                if (DataType == Enums.DataTypes.Response)
                {
                    var structure = new IOCBOutputConfigReplyStruct();
                    var size = Marshal.SizeOf(structure);
                    // A body shorter than 3 bytes leaves IsSuccess and ErrorCode at their
                    // defaults.
                    if (data.Length < size)
                        return false;
                    byte[] managedBytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        managedBytes[i] = data[i];
                    object obj = structure;
                    Deserialize(ref managedBytes, managedBytes.Length, structure.GetType(), ref obj);
                    structure = (IOCBOutputConfigReplyStruct)obj;
                    MapToAttributs(structure);
                    return true;
                }
            }
            catch (Exception ex)
            {
                // Unmarshaling errors are written to the console and turned into false instead of
                // escaping the constructor.
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        private void MapToAttributs(IOCBOutputConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        public override string ToString()
        {
            var builder = new StringBuilder();
            // Request and NotSupported output starts with the DataType name; every non-Response
            // then shows Number and Name, while a Response shows only the reply fields.
            if (DataType == Enums.DataTypes.NotSupported || DataType == Enums.DataTypes.Request)
            {
                builder.AppendLine(this.DataType.ToString());
            }
            if (DataType == Enums.DataTypes.Response)
            {
                builder.AppendLine($"\t Is Success: {this.IsSuccess}");
                builder.AppendLine($"\t Error Code: {this.ErrorCode}");
            }
            else
            {
                builder.AppendLine($"\t Number: {this.Number}");
                builder.AppendLine("\t Name: " + this.Name);
            }
            return builder.ToString();
        }
    }
}
