/*
 * Parses one fixed-size, 117-byte binary transaction record into read-only properties. The
 * byte-array constructor passes the data to XDeserialize. XDeserialize copies the first 117 bytes,
 * marshals them through unmanaged memory into the packed TransactionStruct, then calls
 * MapToAttributs. MapToAttributs turns each field into a property: it reverses the card number and
 * four record IDs, converts Unix-second timestamps to DateTime and applies a signed
 * hour-and-minute offset. Static Size exposes the record length so a batch can be cut into
 * records.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class Transaction
    {
        #region Attributes

        public byte TransactionType { get; private set; }
        public uint SerialNumber { get; set; }
        public uint TxnSequence { get; private set; }
        public byte[] PersonCode { get; private set; }
        public bool IsVisitor { get; private set; }
        public byte BitFormat { get; private set; }
        public byte[] CardStoreAddress { get; private set; }
        public byte[] CardNumber { get; private set; }
        public byte[] FacilityCode { get; private set; }
        public byte IssueLevel { get; private set; }
        public byte CompanyCode { get; private set; }
        public bool IsEvent { get; private set; }
        public TransactionTypes TransactionCode { get; private set; }
        public ushort ReasonCode { get; private set; }
        public DateTime TransactionDateTime { get; private set; }
        public DateTime DeviceDateTime { get; private set; }

        public uint DeviceRecID { get; private set; }
        public uint DoorRecID { get; private set; }
        public uint ReaderRecID { get; private set; }
        public byte DoorNumber { get; private set; }
        public byte ReaderNumber { get; private set; }
        public uint ServerID { get; private set; }
        public byte AuthMode { get; private set; }
        public byte Cheksum { get; private set; }

        #endregion Attributes

        public Transaction() { }

        /// <summary>
        /// Parses at once, but a failed or short parse is not reported: the properties stay at
        /// their defaults, with null arrays and zero numbers.
        /// </summary>
        public Transaction(byte[] data)
        {
            XDeserialize(data);
        }

        /// <summary>
        /// Wire layout of one record. Pack = 1 removes padding and each MarshalAs fixes a field's
        /// width, so the fields sum to 117 bytes: PersonCode at offset 9, CardNumber at 47,
        /// TransactionDateTime at 86, TimeOffsetID at 90, Cheksum at 116. Changing any width or
        /// order shifts every later field and changes Size().
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct TransactionStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte TransactionType;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] SerialNumber;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] TxnSequence;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] PersonCode;

            [MarshalAs(UnmanagedType.U1)]
            public bool IsVisitor;

            [MarshalAs(UnmanagedType.U1)]
            public byte BitFormat;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] CardStoreAddress;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] CardNumber;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FacilityCode;

            [MarshalAs(UnmanagedType.U1)]
            public byte IssueLevel;

            [MarshalAs(UnmanagedType.U1)]
            public byte CompanyCode;

            [MarshalAs(UnmanagedType.U1)]
            public bool IsEvent;

            [MarshalAs(UnmanagedType.U2)]
            public ushort TransactionCode;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ReasonCode;

            [MarshalAs(UnmanagedType.U4)]
            public uint TransactionDateTime;

            /// <summary>
            /// Three bytes: a sign flag, then hours, then minutes, used by MapToAttributs to adjust
            /// TransactionDateTime.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            public byte[] TimeOffsetID;

            [MarshalAs(UnmanagedType.U4)]
            public uint DeviceDateTime;

            [MarshalAs(UnmanagedType.U4)]
            public uint DeviceRecID;

            [MarshalAs(UnmanagedType.U4)]
            public uint DoorRecID;

            [MarshalAs(UnmanagedType.U4)]
            public uint ReaderRecID;

            [MarshalAs(UnmanagedType.U1)]
            public byte DoorNumber;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderNumber;

            [MarshalAs(UnmanagedType.U4)]
            public uint ServerID;

            [MarshalAs(UnmanagedType.U1)]
            public byte AuthMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte Cheksum;
        }

        /// <summary>
        /// Returns true only when a full record was marshalled and mapped. Data shorter than Size()
        /// returns false and leaves the properties untouched, and bytes past the first 117 are
        /// ignored. A null array throws inside the try, is logged to the console and yields false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                TransactionStruct transStruct = new TransactionStruct();

                int structSize = Marshal.SizeOf(transStruct);

                if (data.Length < structSize) return false;

                // Copies exactly the record length, so marshalling never reads past the struct
                // even when data is longer.
                byte[] temp = new byte[structSize];
                for (int i = 0; i < structSize; i++)
                {
                    temp[i] = data[i];
                }

                object structObject = transStruct;
                Deserialize(ref temp, temp.Length, transStruct.GetType(), ref structObject);
                transStruct = (TransactionStruct)structObject;


                MapToAttributs(transStruct);

                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }

            return false;

        }

        /// <summary>
        /// Copies structLen bytes into newly allocated unmanaged memory, has PtrToStructure build a
        /// boxed struct of structType from them, hands it back through DestObj and frees the block.
        /// MyByteArray must hold at least structLen bytes.
        /// </summary>
        private void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            IntPtr MyIntPtr = Marshal.AllocHGlobal(structLen);
            Marshal.Copy(MyByteArray, 0, MyIntPtr, structLen);
            DestObj = Marshal.PtrToStructure(MyIntPtr, structType);
            Marshal.FreeHGlobal(MyIntPtr);
        }

        /// <summary>
        /// SerialNumber and TxnSequence are read in machine byte order, and PersonCode,
        /// CardStoreAddress and FacilityCode are kept as marshalled. All 16 card-number bytes are
        /// reversed, so a value stored in the leading bytes ends up in the trailing ones.
        /// </summary>
        private void MapToAttributs(TransactionStruct transStruct)
        {
            TransactionType = transStruct.TransactionType;
            SerialNumber = BitConverter.ToUInt32(transStruct.SerialNumber, 0);
            TxnSequence = BitConverter.ToUInt32(transStruct.TxnSequence, 0);
            PersonCode = transStruct.PersonCode;
            IsVisitor = transStruct.IsVisitor;
            BitFormat = transStruct.BitFormat;
            CardStoreAddress = transStruct.CardStoreAddress;

            //Card number write in the inverse of the template
            // 09FCF8FE -> Is the card number
            // FEF8FC09 -> is the way is saved
            CardNumber = transStruct.CardNumber.Reverse().ToArray();


            FacilityCode = transStruct.FacilityCode;
            IssueLevel = transStruct.IssueLevel;
            CompanyCode = transStruct.CompanyCode;
            IsEvent = transStruct.IsEvent;
            TransactionCode = (TransactionTypes)transStruct.TransactionCode;
            ReasonCode = transStruct.ReasonCode;


            // FromUnixTimeSeconds gives a UTC instant, and .DateTime returns it with Kind
            // Unspecified.
            TransactionDateTime = DateTimeOffset.FromUnixTimeSeconds(transStruct.TransactionDateTime).DateTime;

            // Flag 1 adds and flag 0 subtracts hours from byte [1] and minutes from byte [2], and
            // any other flag leaves the UTC time as is. Example: 01 05 1E adds 5 h 30 min, and 00
            // 03 00 subtracts 3 h.
            if (transStruct.TimeOffsetID.Length >= 3)
            {
                TimeSpan ts = new TimeSpan((int)transStruct.TimeOffsetID[1], (int)transStruct.TimeOffsetID[2], 0);
                if (transStruct.TimeOffsetID[0] == 1)
                {
                    TransactionDateTime = TransactionDateTime.Add(ts);
                }
                else if (transStruct.TimeOffsetID[0] == 0)
                {
                    TransactionDateTime = TransactionDateTime.Subtract(ts);
                }
            }

            DeviceDateTime = DateTimeOffset.FromUnixTimeSeconds(transStruct.DeviceDateTime).DateTime;
            // Swaps the four bytes of the marshalled value. On a little-endian machine, wire bytes
            // 00 00 01 02 marshal to 0x02010000 and GetBytes gives 00 00 01 02; reversed to 02 01
            // 00 00, they read back as 258. DoorRecID, ReaderRecID and ServerID get the same swap.
            DeviceRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.DeviceRecID).Reverse().ToArray(), 0);
            DoorRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.DoorRecID).Reverse().ToArray(), 0);
            ReaderRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.ReaderRecID).Reverse().ToArray(), 0);
            DoorNumber = transStruct.DoorNumber;
            ReaderNumber = transStruct.ReaderNumber;
            ServerID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.ServerID).Reverse().ToArray(), 0);//ServerID
            AuthMode = transStruct.AuthMode;
            Cheksum = transStruct.Cheksum;
        }

        public override string ToString()
        {
            var builder = new StringBuilder();
            builder.AppendLine(string.Format("\t {0}: {1}", "Transaction", TransactionCode.ToString()));
            builder.AppendLine(string.Format("\t {0}: {1}", "Date Time", TransactionDateTime));
            builder.AppendLine(string.Format("\t {0}: {1}", "Serial Number", SerialNumber));
            builder.AppendLine(string.Format("\t {0}: {1}", "Sequence Number", TxnSequence));

            return builder.ToString();
        }

        /// <summary>
        /// Get size of Transaction struct
        /// </summary>
        /// <returns></returns>
        public static int Size()
        {
            // Marshalled size of TransactionStruct, 117 bytes, which TransactionPackage uses to
            // split a batch and drop short tails.
            var transactionStruct = new TransactionStruct();
            int size = Marshal.SizeOf(transactionStruct);
            return size;
        }

    }
}
