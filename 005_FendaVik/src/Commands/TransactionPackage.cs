/*
 * Carries batches of transaction records from a device, and the short reply sent back. A received
 * Request holds a one-byte count followed by 117-byte records, and each record is parsed into a
 * Transaction. A Response holds the count plus a 4-byte serial number, five bytes in all. A
 * package built with no arguments is a Response, and MapToStruct serializes only that form.
 */
using FendaVik.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class TransactionPackage : CommandBase
    {
        /// <summary>
        /// Header of a request payload: only the count byte that precedes the records.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfTransactions; // Number Of Transactions In Packet
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStructResponse
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfTransactions; // Number Of Transactions In Packet

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] SerialNumber;
        }

        public byte NumberOfTransactions { get; set; }
        public UInt32 SerialNumber { get; set; }
        public List<Transaction> Transactions { get; set; }

        /// <summary>
        /// Builds an outgoing reply; the caller sets NumberOfTransactions and SerialNumber, and
        /// MapToStruct writes both out.
        /// </summary>
        public TransactionPackage() : base(CommandTypes.TransactionPackage)
        {
            this.DataType = DataTypes.Response;
        }

        /// <summary>
        /// The parse result is dropped, so Transactions stays null unless the request branch runs.
        /// </summary>
        public TransactionPackage(byte[] data) : base(data)
        {
            this.XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

        /// <summary>
        /// A response is the count byte followed by SerialNumber in BitConverter byte order, 5
        /// bytes in all; any other DataType yields an empty payload.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Response)
            {
                var mystruct = new TransactionStructResponse
                {
                    NumberOfTransactions = this.NumberOfTransactions,
                    SerialNumber = BitConverter.GetBytes(this.SerialNumber)
                };

                var structsize = Marshal.SizeOf(mystruct);

                return this.Serialize(mystruct, structsize);
            }
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (this.DataType == DataTypes.Request)
                {
                    var mystruct = new TransactionStruct();

                    var headerSize = Marshal.SizeOf(mystruct);

                    if (data.Length < headerSize)
                        return false;

                    byte[] header = new byte[headerSize];

                    for (int n = 0; n < headerSize; n++)
                        header[n] = data[n];

                    //pass header to struct
                    object obj = mystruct;
                    Deserialize(ref header, header.Length, mystruct.GetType(), ref obj);
                    mystruct = (TransactionStruct)obj;

                    this.MapToAttributs(mystruct);

                    this.Transactions = new List<Transaction>();

                    // Splits the bytes after the count into groups by index / 117. A 245-byte
                    // payload leaves 244 bytes, which form groups of 117, 117 and 10. The short
                    // last group fails the size check and is dropped, giving two Transactions.
                    // NumberOfTransactions is never compared with this count.
                    foreach (var chunk in data.Skip(headerSize).Select((x, i) => new { Index = i, Value = x }).GroupBy(x => x.Index / Transaction.Size()).Select(x => x.Select(v => v.Value).ToList()).ToList())
                    {
                        if (chunk.ToArray().Count() >= Transaction.Size())
                        {
                            var transaction = new Transaction(chunk.ToArray());

                            this.Transactions.Add(transaction);

                            // Each record overwrites SerialNumber, so the package ends up holding
                            // the last record's serial number.
                            this.SerialNumber = transaction.SerialNumber;
                        }
                    }
                    return true;
                }
                else if (this.DataType == DataTypes.Response)
                {
                    var mystruct = new TransactionStructResponse();

                    var headerSize = Marshal.SizeOf(mystruct);

                    if (data.Length < headerSize)
                        return false;

                    byte[] header = new byte[headerSize];

                    for (int n = 0; n < headerSize; n++)
                        header[n] = data[n];

                    //pass header to struct
                    object obj = mystruct;
                    Deserialize(ref header, header.Length, mystruct.GetType(), ref obj);
                    mystruct = (TransactionStructResponse)obj;

                    this.MapToAttributs(mystruct);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            // Reached when DataType is neither Request nor Response.
            return false;
        }

        private void MapToAttributs(TransactionStruct transStruct)
        {
            this.NumberOfTransactions = transStruct.NumberOfTransactions;
        }
        private void MapToAttributs(TransactionStructResponse transStruct)
        {
            this.NumberOfTransactions = transStruct.NumberOfTransactions;
            this.SerialNumber = BitConverter.ToUInt32(transStruct.SerialNumber, 0);
        }

        /// <summary>
        /// A request shows the serial number and each parsed transaction, a response only the
        /// serial number, and any other type shows its DataType.
        /// </summary>
        public override String ToString()
        {
            StringBuilder builder = new StringBuilder();
            if (this.DataType == DataTypes.Request)
            {
                builder.AppendLine(String.Format("\t {0}: {1}", "Serial Number", this.SerialNumber));
                if (this.Transactions != null)
                {
                    foreach (var trans in this.Transactions)
                    {
                        builder.AppendLine(trans.ToString());
                    }
                }
            }
            else if (this.DataType == DataTypes.Response)
                builder.AppendLine(String.Format("\t {0}: {1}", "Serial Number", this.SerialNumber));
            else
                builder.AppendLine(String.Format("\t {0}: {1}", "DataType", this.DataType.ToString()));
            return builder.ToString();
        }
    }
}
