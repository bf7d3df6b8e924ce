/*
 * Decodes one fixed-size transaction record from a device into typed properties. The constructor
 * copies the first 117 bytes into a packed struct through an unmanaged buffer, then maps each
 * field. Some multi-byte values are read as they lie, others have their byte order reversed, and
 * timestamps become DateTimes. TransactionPackage uses Size() to cut its payload into records and
 * builds one Transaction per record. TimeStampToUTC and ToString work only on the mapped
 * properties.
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
        /// <summary>
        /// Pack = 1 keeps the fields unpadded, so a record is 117 bytes. This order and these sizes
        /// must match the device's record exactly, and Size() reports the total.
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

            /// <summary>
            /// Marshalled as one byte; any non-zero value becomes true, and IsEvent works the same
            /// way.
            /// </summary>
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
            public UInt16 TransactionCode;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ReasonCode;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 TransactionDateTime;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            public byte[] TimeOffsetID;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DeviceDateTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DeviceRecID;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DoorRecID;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 ReaderRecID;

            [MarshalAs(UnmanagedType.U1)]
            public byte DoorNumber;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderNumber;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 ServerID;

            [MarshalAs(UnmanagedType.U1)]
            public byte AuthMode;
            
            [MarshalAs(UnmanagedType.U1)]
            public byte Cheksum;
        }
        public Transaction() { }

        /// <summary>
        /// Parses the data at once and drops the bool result. Input shorter than 117 bytes, or a
        /// marshalling error, therefore leaves every property at its default.
        /// </summary>
        public Transaction(byte[] data)
        {
            this.XDeserialize(data);
        }
        public Byte TransactionType { get; private set; }
        public UInt32 SerialNumber { get; set; }
        public UInt32 TxnSequence { get; private set; }
        public Byte[] PersonCode { get; private set; }
        public Boolean IsVisitor { get; private set; }
        public Byte BitFormat { get; private set; }
        public Byte[] CardStoreAddress { get; private set; }
        public Byte[] CardNumber { get; private set; }
        public Byte[] FacilityCode { get; private set; }
        public Byte IssueLevel { get; private set; }
        public Byte CompanyCode { get; private set; }
        public Boolean IsEvent { get; private set; }
        public TransactionTypes TransactionCode { get; private set; }
        public UInt16 ReasonCode { get; private set; }
        public DateTime TransactionDateTime { get; private set; }
        public DateTime DeviceDateTime { get; private set; }
        public UInt32 DeviceRecID { get; private set; }
        public UInt32 DoorRecID { get; private set; }
        public UInt32 ReaderRecID { get; private set; }
        public Byte DoorNumber { get; private set; }
        public Byte ReaderNumber { get; private set; }
        public UInt32 ServerID { get; private set; }
        public Byte AuthMode { get; private set; }
        public Byte Cheksum { get; private set; }

        /// <summary>
        /// Copies the first Size() bytes and ignores the rest. Exceptions are printed to the
        /// console and reported as false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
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
                this.Deserialize(ref header, header.Length, mystruct.GetType(), ref obj);
                mystruct = (TransactionStruct)obj;
                this.MapToAttributs(mystruct);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
            return false;
        }

        /// <summary>
        /// Copies structLen bytes into newly allocated unmanaged memory, lets PtrToStructure build
        /// a boxed struct from it, and then frees that memory. structLen must not exceed the array
        /// length, or Marshal.Copy throws.
        /// </summary>
        private void Deserialize(ref Byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            IntPtr mybytearrayptr = Marshal.AllocHGlobal(structLen);
            Marshal.Copy(MyByteArray, 0, mybytearrayptr, structLen);
            DestObj = Marshal.PtrToStructure(mybytearrayptr, structType);
            Marshal.FreeHGlobal(mybytearrayptr);
        }

        private void MapToAttributs(TransactionStruct transStruct)
        {
            this.TransactionType = transStruct.TransactionType;
            // SerialNumber and TxnSequence are read from raw byte arrays by BitConverter, so they
            // follow the machine's byte order. On little-endian hosts the bytes 01 00 00 00 give
            // 1.
            this.SerialNumber = BitConverter.ToUInt32(transStruct.SerialNumber, 0);
            this.TxnSequence = BitConverter.ToUInt32(transStruct.TxnSequence, 0);
            this.PersonCode = transStruct.PersonCode;
            this.IsVisitor = transStruct.IsVisitor;

            this.BitFormat = transStruct.BitFormat;
            this.CardStoreAddress = transStruct.CardStoreAddress;
            
            // The 16 card bytes are stored reversed, so the last received byte becomes
            // CardNumber[0].
            this.CardNumber = transStruct.CardNumber.Reverse().ToArray();
            
            this.FacilityCode = transStruct.FacilityCode;
            this.IssueLevel = transStruct.IssueLevel;
            this.CompanyCode = transStruct.CompanyCode;
            this.IsEvent = transStruct.IsEvent;


            // The cast keeps any 16-bit code, including codes TransactionTypes has no name for;
            // ToString then prints the bare number.
            this.TransactionCode = (TransactionTypes)transStruct.TransactionCode;
            this.ReasonCode = transStruct.ReasonCode;
            // Unix seconds become a DateTime with Kind Unspecified, and TimeStampToUTC later
            // treats that clock reading as panel-local time.
            this.TransactionDateTime = DateTimeOffset.FromUnixTimeSeconds(transStruct.TransactionDateTime).DateTime;

            this.DeviceDateTime = DateTimeOffset.FromUnixTimeSeconds(transStruct.DeviceDateTime).DateTime;

            // These four IDs are byte-swapped by GetBytes, then Reverse, then ToUInt32, so a
            // marshalled 0x01020304 becomes 0x04030201.
            this.DeviceRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.DeviceRecID).Reverse().ToArray(), 0);
            this.DoorRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.DoorRecID).Reverse().ToArray(), 0);
            this.ReaderRecID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.ReaderRecID).Reverse().ToArray(), 0);
            this.DoorNumber = transStruct.DoorNumber;
            this.ReaderNumber = transStruct.ReaderNumber;
            this.ServerID = BitConverter.ToUInt32(BitConverter.GetBytes(transStruct.ServerID).Reverse().ToArray(), 0);
            this.AuthMode = transStruct.AuthMode;
            this.Cheksum = transStruct.Cheksum;
        }

        /// <summary>
        /// Treats TransactionDateTime as wall-clock time in the named zone, so in a zone two hours
        /// ahead of UTC, 12:00 becomes 10:00 UTC. If the name matches the local zone id, or no
        /// system zone has that id, ToUniversalTime converts it as the machine's local time
        /// instead.
        /// </summary>
        public DateTime TimeStampToUTC(string regionalTimeZone)
        {
            if (!String.Equals(regionalTimeZone, TimeZoneInfo.Local.Id, StringComparison.OrdinalIgnoreCase))
            {
                var TZ = TimeZoneInfo.GetSystemTimeZones().FirstOrDefault(tz => String.Equals(tz.Id, regionalTimeZone, StringComparison.OrdinalIgnoreCase));
                if (TZ != null)
                {
                    // Forces Kind to Unspecified, which ConvertTimeToUtc accepts for any source
                    // zone.
                    var localDateTime = DateTime.SpecifyKind(this.TransactionDateTime, DateTimeKind.Unspecified);
                    return TimeZoneInfo.ConvertTimeToUtc(localDateTime, TZ);
                }
            }
            return this.TransactionDateTime.ToUniversalTime();
        }

        /// <summary>
        /// Builds a multi-line summary of selected fields; PersonCode, ServerID and several others
        /// are not printed.
        /// </summary>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();

            builder.AppendLine(String.Format("Audit Type: {0} ({1})", this.TransactionCode.ToString(), (short)this.TransactionCode));
            builder.AppendLine(String.Format("Audit Number: {0}", this.TxnSequence));
            builder.AppendLine(String.Format("Timestamp (local panel): {0}", this.TransactionDateTime));
            builder.AppendLine(String.Format("Is Event: {0}", this.IsEvent));
            builder.AppendLine(String.Format("Device Rec ID: {0}", this.DeviceRecID));
            
            builder.AppendLine(String.Format("Door Rec ID: {0}", this.DoorRecID));

            builder.AppendLine(String.Format("Door Number: {0}", this.DoorNumber));
            builder.AppendLine(String.Format("Reader Rec ID: {0}", this.ReaderRecID));
            builder.AppendLine(String.Format("Reader Number: {0}", this.ReaderNumber));

            // BitConverter.ToString gives "0A-1B"; replacing each dash with ", 0x" and adding a
            // leading "0x" yields "0x0A, 0x1B".
            builder.AppendLine("Card Number: 0x"+BitConverter.ToString(this.CardNumber).Replace("-", ", 0x"));

            builder.AppendLine(String.Format("Bit Format: {0}", this.BitFormat));
            return builder.ToString();
        }
        /// <summary>
        /// Returns the struct's byte count (117), which TransactionPackage uses as the record
        /// stride.
        /// </summary>
        public static int Size()
        {
            var mystruct = new TransactionStruct();
            return Marshal.SizeOf(mystruct);
        }
    }
}
