/*
 * Carries a batch of transaction records inside a command frame. The byte-array constructor gives
 * the whole frame to the base class and parses only what follows HeaderSize. A Request body is one
 * count byte followed by 117-byte Transaction records, each parsed in turn. A Response body is a
 * count byte plus a four-byte serial number. For outgoing messages, the parameterless constructor
 * sets DataType to Response and MapToStruct packs the count and SerialNumber into those five
 * bytes.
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
        #region Attributes

        public byte NumberOfTransactions { get; set; }
        public uint SerialNumber { get; set; }
        /// <summary>
        /// Filled only when a Request is parsed and otherwise null, which ToString tolerates.
        /// </summary>
        public List<Transaction> Transactions { get; set; }

        #endregion Attributes

        public TransactionPackage() : base(CommandTypes.TransactionPackage)
        {
            this.DataType = DataTypes.Response;
        }

        /// <summary>
        /// A parse failure is not reported and leaves the properties at their defaults.
        /// </summary>
        public TransactionPackage(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }


        /// <summary>
        /// One-byte prefix of a Request body, with the records following it.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfTransactions;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStructResponse
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfTransactions;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] SerialNumber;
        }

        /// <summary>
        /// Only a Response yields body bytes: the count and SerialNumber, in BitConverter's machine
        /// byte order, five bytes in all. Any other DataType gives an empty array.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Response)
            {
                TransactionStructResponse transStruct = new TransactionStructResponse
                {
                    NumberOfTransactions = (byte)NumberOfTransactions,
                    SerialNumber = BitConverter.GetBytes(SerialNumber)
                };

                return Serialize(transStruct, Marshal.SizeOf(transStruct));
            }

            return new byte[0];

        }

        /// <summary>
        /// Construct Transaction Package Object from raw Data
        /// </summary>
        /// <param name="data">raw data of Transaction Package</param>
        /// <returns></returns>

        private bool XDeserialize(byte[] data)
        {
            // Returns false on a body shorter than its struct, on a DataType other than Request or
            // Response, or on any exception, which is logged to the console.
            try
            {
                if (DataType == DataTypes.Request)
                {
                    TransactionStruct transStruct = new TransactionStruct();

                    int structSize = Marshal.SizeOf(transStruct);

                    if (data.Length < structSize) return false;

                    byte[] temp = new byte[structSize];
                    for (int i = 0; i < structSize; i++)
                    {
                        temp[i] = data[i];
                    }

                    object structObject = transStruct;
                    Deserialize(ref temp, temp.Length, transStruct.GetType(), ref structObject);
                    transStruct = (TransactionStruct)structObject;


                    MapToAttributs(transStruct);

                    // Records are counted from the bytes present, not from NumberOfTransactions.
                    // With 241 body bytes, 240 remain after the count byte: indices 0–116 and
                    // 117–233 form two full records, and the last 6 bytes form a short group that
                    // the length check drops.
                    Transactions = new List<Transaction>();
                    var splittedArr = data.Skip(structSize)  // skip initial structSize bytes
                        .Select((x, i) => new { Index = i, Value = x }) // split the byte[]
                        .GroupBy(x => x.Index / Transaction.Size())     // By the length of single transaction
                        .Select(x => x.Select(v => v.Value).ToList()) // re-create the byte[] 
                        .ToList(); // Create the list


                    foreach (List<byte> trans in splittedArr)
                    {
                        if (trans.ToArray().Count() >= Transaction.Size())
                        {
                            var transaction = new Transaction(trans.ToArray());
                            Transactions.Add(transaction);
                            // Each accepted record overwrites SerialNumber, so it ends as the last
                            // full record's serial; with no full record it keeps its earlier
                            // value.
                            this.SerialNumber = transaction.SerialNumber; // update the serial number to get the latest one
                        }
                    }

                    return true;
                }
                else if (DataType == DataTypes.Response)
                {
                    //Response
                    TransactionStructResponse transStruct = new TransactionStructResponse();

                    int structSize = Marshal.SizeOf(transStruct);

                    if (data.Length < structSize) return false;

                    byte[] temp = new byte[structSize];
                    for (int i = 0; i < structSize; i++)
                    {
                        temp[i] = data[i];
                    }

                    object structObject = transStruct;
                    Deserialize(ref temp, temp.Length, transStruct.GetType(), ref structObject);
                    transStruct = (TransactionStructResponse)structObject;


                    MapToAttributs(transStruct);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(TransactionStruct transStruct)
        {
            NumberOfTransactions = transStruct.NumberOfTransactions;
        }

        private void MapToAttributs(TransactionStructResponse transStruct)
        {
            NumberOfTransactions = transStruct.NumberOfTransactions;
        }

        #region Overrides
        /// <summary>
        /// A Request prints the serial and each record's summary, a Response only the serial, and
        /// any other type its DataType.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();

            if (DataType == DataTypes.Request)
            {
                builder.AppendLine(string.Format("\t {0}: {1}", "Serial Number", SerialNumber));

                if (Transactions != null)
                {
                    foreach (var trans in Transactions)
                    {
                        builder.AppendLine(trans.ToString());
                    }
                }

            }
            else if (DataType == DataTypes.Response)
            {
                builder.AppendLine(string.Format("\t {0}: {1}", "Serial Number", SerialNumber));
            }
            else
            {
                builder.AppendLine(string.Format("\t {0}: {1}", "DataType", DataType.ToString()));
            }

            return builder.ToString();
        }

        #endregion
    }
}
