/*
 * Builds a transaction request. A new instance is marked as a request, and MapToStruct packs
 * NumberToSend and SequenseNumber into a 5-byte body: one count byte followed by a 4-byte sequence
 * number. A frame passed to the byte[] constructor goes through the base constructor, and its
 * payload after the header is handed to XDeserialize.
 */
using FendaVik.Enums;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class GetTransaction : CommandBase
    {
        /// <summary>
        /// Pack = 1 keeps the struct at 5 bytes. Default alignment would pad the count byte to 4
        /// bytes before the uint.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStructRequest
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberToSend;

            [MarshalAs(UnmanagedType.U4)]
            public uint SequenseNumber;
        }

        public GetTransaction() : base(CommandTypes.GetTransaction)
        {
            DataType = DataTypes.Request;
        }

        public GetTransaction(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());

        }

        #region Properties
        public byte NumberToSend { get; set; }
        public uint SequenseNumber { get; set; } = 0;
        #endregion

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                var temp = new TransactionStructRequest()
                {
                    NumberToSend = NumberToSend,
                    SequenseNumber = SequenseNumber
                };

                return Serialize(temp, Marshal.SizeOf(temp));
            }

            // Only requests carry a body. Every other data type serializes to an empty array.
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            return true;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            return sb.ToString();
        }
    }
}
