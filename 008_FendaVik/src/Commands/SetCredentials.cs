/*
 * Builds and parses a credential command that carries one user record. A new instance starts as a
 * Request with preset defaults. MapToStruct turns the properties into a packed 134-byte
 * SetCredentialStruct, or into a 43-byte SetCredentialResponseStruct when DataType is Response,
 * and hands it to Serialize. The byte-array constructor skips the header and lets XDeserialize
 * pick a struct by DataType, copy its bytes and map them back to properties. On the paths that map
 * it, the card number is byte-reversed between the property and the struct.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class SetCredentials : CommandBase
    {
        #region StructDefination
        /// <summary>
        /// Request layout: 134 bytes with Pack = 1 and no padding. Each ByValArray field is an
        /// inline fixed-length array of the SizeConst shown.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct SetCredentialStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte BatchNumber;
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfUsers;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] CardNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FacilityCode;
            [MarshalAs(UnmanagedType.U1)]
            public byte IssueLevel;
            [MarshalAs(UnmanagedType.U1)]
            public byte BitFormat;
            /// <summary>
            /// Unix seconds held in an unsigned 32-bit field. MapToStruct casts the long from
            /// ToUnixTimeSeconds down to this width.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public uint EnableTime;
            [MarshalAs(UnmanagedType.U4)]
            public uint DisableTime;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessRight;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessType;
            [MarshalAs(UnmanagedType.U1)]
            public byte WorkingDays;
            [MarshalAs(UnmanagedType.U1)]
            public byte CompanyCode;
            [MarshalAs(UnmanagedType.U2)]
            public ushort CustomerID;
            [MarshalAs(UnmanagedType.U1)]
            public byte Privileges;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] PersonCode;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] PersonName;
            [MarshalAs(UnmanagedType.U1)]
            public byte IsVisitor;
            [MarshalAs(UnmanagedType.U1)]
            public byte IsPinMandatory;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public byte[] PINNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            public byte[] TimeZoneID;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] DOB;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] DOA;
        }

        /// <summary>
        /// Response layout, 43 bytes. It carries batch, count, card and facility data, a 4-byte
        /// StoreAddress, a one-byte Successful flag and a 2-byte ErrorCode.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct SetCredentialResponseStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte BatchNumber;
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfUsers;
            [MarshalAs(UnmanagedType.U4)]
            public int StoreAddress;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] CardNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FacilityCode;
            [MarshalAs(UnmanagedType.U1)]
            public byte IssueLevel;
            [MarshalAs(UnmanagedType.U1)]
            public byte BitFormat;
            [MarshalAs(UnmanagedType.U1)]
            public bool Successful;
            [MarshalAs(UnmanagedType.U2)]
            public short ErrorCode;
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Defaults for a new request: not a visitor, no PIN required and issue level 0.
        /// WorkingDays and AccessType are set to 255, with every bit of the byte set.
        /// </summary>
        public SetCredentials() : base(CommandTypes.SetCredentials)
        {
            DataType = DataTypes.Request;
            IsVisitor = false;
            IsPinMandatory = false;
            IssueLevel = 0;
            WorkingDays = 255;
            AccessType = 255;
        }

        public SetCredentials(byte[] data) : base(data)
        {
            // DataType is not assigned here, so the layout XDeserialize picks depends on the value
            // left by base construction. Its bool result is discarded.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }
        #endregion

        #region Properties
        public byte BatchNumber { get; set; }
        public byte NumberOfUsers { get; set; }
        /// <summary>
        /// MapToStruct writes this reversed and the response parser reverses it back, so the
        /// property holds the opposite byte order to the struct. A null value makes MapToStruct
        /// throw at Reverse.
        /// </summary>
        public byte[] CardNumber { get; set; }
        public byte[] FacilityCode { get; set; }
        public byte IssueLevel { get; set; }
        public byte BitFormat { get; set; }
        /// <summary>
        /// Converted to Unix seconds by MapToStruct. DateTimeOffset honours the Kind, so a Local or
        /// Unspecified value is shifted by the local offset before the conversion.
        /// </summary>
        public DateTime EnableTime { get; set; }
        public DateTime DisableTime { get; set; }
        public byte AccessRight { get; set; }
        public byte AccessType { get; set; }
        public byte WorkingDays { get; set; }
        public byte CompanyCode { get; set; }
        public ushort CustomerID { get; set; }
        public byte Privileges { get; set; }
        /// <summary>
        /// Sent as ASCII, padded on the right with spaces to 32 characters; a null value makes
        /// MapToStruct throw at PadRight. The same rule applies to PersonName.
        /// </summary>
        public string PersonCode { get; set; }
        public string PersonName { get; set; }
        public bool IsVisitor { get; set; }
        public bool IsPinMandatory { get; set; }
        /// <summary>
        /// Sent as hexadecimal digits, not decimal. For example, 1234 becomes "4D2", is padded to
        /// "0004D2", and is written as six ASCII bytes.
        /// </summary>
        public int PinNumber { get; set; }
        public byte[] TimeZoneID { get; set; }
        public byte[] DOB { get; set; }
        public byte[] DOA { get; set; }

        /// <summary>
        /// Filled only when a response is parsed.
        /// </summary>
        public bool Successful { get; set; }
        public short ErrorCode { get; set; }
        #endregion

        #region Public Methods        
        protected override byte[] MapToStruct()
        {
            // A Request builds the full credential record and a Response builds the short reply.
            // Any other DataType yields an empty array.
            if (this.DataType == DataTypes.Request)
            {
                var instance = new SetCredentialStruct
                {
                    BatchNumber = BatchNumber,
                    NumberOfUsers = NumberOfUsers,
                    CardNumber = CardNumber.Reverse().ToArray(),
                    FacilityCode = FacilityCode.Reverse().ToArray(),
                    IssueLevel = IssueLevel,
                    BitFormat = BitFormat,
                    EnableTime = (uint)new DateTimeOffset(EnableTime).ToUnixTimeSeconds(),
                    DisableTime = (uint)new DateTimeOffset(DisableTime).ToUnixTimeSeconds(),
                    AccessRight = AccessRight,
                    AccessType = AccessType,
                    WorkingDays = WorkingDays,
                    CompanyCode = CompanyCode,
                    CustomerID = CustomerID,
                    Privileges = Privileges,
                    PersonCode = Encoding.ASCII.GetBytes(PersonCode.PadRight(32, ' ')),
                    PersonName = Encoding.ASCII.GetBytes(PersonName.PadRight(32, ' ')),
                    IsVisitor = Convert.ToByte(IsVisitor),
                    IsPinMandatory = Convert.ToByte(IsPinMandatory),
                    PINNumber = Encoding.ASCII.GetBytes(PinNumber.ToString("X").PadLeft(6, '0')),
                    TimeZoneID = TimeZoneID,
                    DOB = DOB,
                    DOA = DOA
                };
                // The length passed is the unmanaged size, 134 bytes.
                return Serialize(instance, Marshal.SizeOf(instance));
            }
            if (this.DataType == DataTypes.Response)
            {
                // CardNumber is reversed as in the request, while FacilityCode is copied in the
                // order held.
                var instance = new SetCredentialResponseStruct
                {
                    BatchNumber = BatchNumber,
                    NumberOfUsers = NumberOfUsers,
                    CardNumber = CardNumber.Reverse().ToArray(),
                    FacilityCode = FacilityCode,
                    IssueLevel = IssueLevel,
                    BitFormat = BitFormat,
                    Successful = Successful,
                    ErrorCode = ErrorCode,
                };
                return Serialize(instance, Marshal.SizeOf(instance));
            }
            return new byte[0];
        }

        /// <summary>
        /// Branches on DataType, copies exactly the chosen struct's size from data, and rebuilds
        /// the struct through Deserialize. Returns false for data shorter than that struct, for a
        /// DataType that is neither Request nor Response, and after printing any exception.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (this.DataType == DataTypes.Request)
                {
                    var instance = new SetCredentialStruct();
                    var structSize = Marshal.SizeOf(instance);
                    if (data.Length < structSize) return false;
                    var structByteArray = new byte[structSize];
                    for (int i = 0; i < structSize; ++i)
                    {
                        structByteArray[i] = data[i];
                    }
                    object outObj = instance;
                    Deserialize(ref structByteArray, structByteArray.Length, instance.GetType(), ref outObj);
                    instance = (SetCredentialStruct)outObj;
                    MapToAttributs(instance);
                    return true;
                }
                if (this.DataType == DataTypes.Response)
                {
                    var instance = new SetCredentialResponseStruct();
                    var structSize = Marshal.SizeOf(instance);
                    if (data.Length < structSize) return false;
                    var structByteArray = new byte[structSize];
                    for (int i = 0; i < structSize; ++i)
                    {
                        structByteArray[i] = data[i];
                    }
                    object outObj = instance;
                    Deserialize(ref structByteArray, structByteArray.Length, instance.GetType(), ref outObj);
                    instance = (SetCredentialResponseStruct)outObj;
                    MapToAttributs(instance);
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

        private void MapToAttributs(SetCredentialStruct credentialStruct)
        {
        }

        /// <summary>
        /// Reverses the struct's card array in place and keeps that same array as CardNumber,
        /// undoing the reversal MapToStruct applies. Only CardNumber, Successful and ErrorCode are
        /// copied from the struct.
        /// </summary>
        private void MapToAttributs(SetCredentialResponseStruct credentialStruct)
        {
            var data = credentialStruct.CardNumber;
            Array.Reverse(data);
            CardNumber = data;
            Successful = credentialStruct.Successful;
            ErrorCode = credentialStruct.ErrorCode;
        }
        #endregion

        #region Overrides
        /// <summary>
        /// The Response branch prints the card as uppercase hex without separators; bytes 0x0A,
        /// 0xFF give "0AFF". A DataType other than Request or Response prints just its name.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();
            if (DataType == DataTypes.Request)
            {

            }
            else if (DataType == DataTypes.Response)
            {
                builder.AppendLine(string.Format("\t {0}: {1}", "Card Number", BitConverter.ToString(CardNumber).Replace("-", "")));
                builder.AppendLine(string.Format("\t {0}: {1}", "Successful", Successful));
                builder.AppendLine(string.Format("\t {0}: {1}", "Error Code", ErrorCode));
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
