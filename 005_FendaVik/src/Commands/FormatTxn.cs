/*
 * Sends and reads the transaction format command. The request payload is one byte, the numeric
 * value of formatTransaction, and it is produced whatever DataType holds. For a received frame,
 * the bytes after HeaderSize are read only when DataType is Response. In that case the first three
 * bytes go into a packed reply struct whose success flag and error code become IsSuccess and
 * ErrorCode. ToString prints the data type for requests and unsupported frames, or the two reply
 * values.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// Format Tx
    /// </summary>
    public class FormatTxn : CommandBase
    {
        public FormatTxn() : base(CommandTypes.FormatTxn)
        {
            DataType = DataTypes.Request;
        }

        public FormatTxn(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        public FormatTransactionOptions formatTransaction { get; set; }

        public bool IsSuccess { get; set; }

        public UInt16 ErrorCode { get; set; }

        /// <summary>
        /// Map all of the attributes into a byte[]
        /// </summary>
        /// <returns></returns>
        protected override byte[] MapToStruct()
        {
            // The enum is cast to its byte value; for example, an option whose value is 2 gives
            // the payload {0x02}.
            return new[] {(byte) formatTransaction};
        }

        /// <summary>
        /// Maps a byte array received from Controller
        /// </summary>
        /// <returns>True if the data was mapped</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Received requests are not decoded, so formatTransaction keeps its default.
                if (DataType == DataTypes.Response)
                {
                    FormatTxnStructReply formatTxnStructReply = new FormatTxnStructReply();
                    var dataLength = Marshal.SizeOf(formatTxnStructReply);
                    // The reply needs 3 bytes; a shorter payload returns false and leaves the
                    // properties unset.
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    // Only the first three bytes are copied, and any extra bytes are ignored.
                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = formatTxnStructReply;
                    Deserialize(ref newByteArray, newByteArray.Length, formatTxnStructReply.GetType(), ref tempStr);
                    formatTxnStructReply = (FormatTxnStructReply) tempStr;

                    MapToAttributs(formatTxnStructReply);

                    return true;
                }
            }
            catch (Exception e)
            {
                // A marshalling exception is written to the console and turned into false instead
                // of escaping the constructor.
                Console.WriteLine(e.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(FormatTxnStructReply formatTxnStructReply)
        {
            IsSuccess = formatTxnStructReply.IsSuccess;
            ErrorCode = formatTxnStructReply.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            // The two checks cover separate DataType values; any other value leaves the returned
            // string empty.
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
            {
                exportString.AppendLine($"\t {DataType.ToString()}");
            }

            if (DataType == DataTypes.Response)
            {
                exportString.AppendLine($"\t {"IsSuccess"}: {IsSuccess}");
                exportString.AppendLine($"\t {"Error Code"}: {ErrorCode}");
            }

            return exportString.ToString();
        }

        /// <summary>
        /// A flag byte followed by a two-byte error code, 3 bytes in total when packed.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FormatTxnStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
    }
}
