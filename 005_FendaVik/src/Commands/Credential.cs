/*
 * Holds one access credential in managed form and packs it into one of two fixed binary records.
 * MapToStruct fills the 177-byte CredentialStruct, and MapToUserDBStruct fills UserDBStruct, a
 * shorter record with an 8-byte card number and a 17-byte name. Both converters reverse the card
 * number bytes and turn the two DateTime bounds into Unix seconds through ConvertToEpochTimestamp.
 * They pad or cut text to its fixed width and spread GroupNumbers over 40 low bytes plus 5 bytes
 * of ninth-bit flags. The byte-array constructor goes the other way: XDeserialize and Deserialize
 * copy the payload into unmanaged memory, marshal it back into a CredentialStruct and hand it to
 * MapToAttributs.
 */
using FendaVik.Enums;
using FendaVik.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class Credential
    {
        #region Inits

        /// <summary>
        /// Sets defaults only for the flags, issue level and status. CardNumber, FacilityCode,
        /// PersonCode and PersonName stay null and must be assigned before MapToStruct, because its
        /// Reverse and Length calls on them would throw.
        /// </summary>
        public Credential()
        {
            IsVisitor = false;
            IsPinMandatory = false;
            IssueLevel = 0;
            // Starts Status with both anti-passback flags combined; the Map methods write Status
            // as a single byte, so only its low 8 bits reach the record.
            Status = CredentialStatus.AntiPassbackOut | CredentialStatus.AntiPassbackIn;
        }

        /// <summary>
        /// Needs at least as many bytes as CredentialStruct occupies. A shorter array or a
        /// marshalling error makes XDeserialize return false, which this constructor ignores, so
        /// the properties keep their default values.
        /// </summary>
        public Credential(byte[] data)
        {
            XDeserialize(data);
        }

        #endregion

        #region Fields

        /// <summary>
        /// Written in reverse byte order: MapToStruct uses every byte, and MapToUserDBStruct keeps
        /// only the first 8 after reversing.
        /// </summary>
        public byte[] CardNumber { get; set; }
        public byte[] FacilityCode { get; set; }
        public byte IssueLevel { get; set; }
        public byte BitFormat { get; set; }
        public DateTime EnableTime { get; set; }
        public DateTime DisableTime { get; set; }
        public byte AccessRight { get; set; }
        public CredentialStatus Status { get; set; }
        public CredentialTempGroupStatus TempGroupStatus { get; set; }
        public ushort CustomerID { get; set; }
        public Privileges Privileges { get; set; }
        public string PersonCode { get; set; }
        public string PersonName { get; set; }
        public bool IsVisitor { get; set; }
        public bool IsPinMandatory { get; set; }
        /// <summary>
        /// Sent as six ASCII hex digits in CredentialStruct but as a raw 32-bit number in
        /// UserDBStruct.
        /// </summary>
        public uint PinNumber { get; set; }
        public byte[] TimeZoneID { get; set; }
        public byte[] DOB { get; set; }
        public byte[] DOA { get; set; }
        /// <summary>
        /// May be null, which both Map methods treat as an empty list. Only 40 positions exist, so
        /// a 41st entry indexes past GroupBytes and throws. Each value carries 9 bits: its low byte
        /// plus one flag bit.
        /// </summary>
        public List<UInt16> GroupNumbers { get; set; }
        public byte LimitedNumberOfUses { get; set; }

        #endregion


        /// <summary>
        /// Builds CredentialStruct from the properties and serializes it at its marshalled size.
        /// Several values land in slots with other names: Status goes to WorkingDays,
        /// TempGroupStatus to CompanyCode and LimitedNumberOfUses to AccessType.
        /// </summary>
        public byte[] MapToStruct()
        {

            // Text is forced to exactly 32 ASCII bytes: "AB" becomes "AB" plus 30 spaces, and a
            // 40-character name keeps only its first 32. PinNumber 1234 becomes hex "4D2", is
            // padded to "0004D2" and is stored as six ASCII bytes. TimeZoneID, DOB and DOA pass
            // through unchanged into their 3-, 4- and 4-byte fields.
            CredentialStruct credentialStruct =
                new CredentialStruct
                {
                    CardNumber = CardNumber.Reverse().ToArray(),
                    FacilityCode = FacilityCode.Reverse().ToArray(),
                    IssueLevel = IssueLevel,
                    BitFormat = BitFormat,
                    EnableTime = ConvertToEpochTimestamp(EnableTime),
                    DisableTime = ConvertToEpochTimestamp(DisableTime),
                    AccessRight = AccessRight,
                    AccessType = LimitedNumberOfUses,
                    WorkingDays = (byte)Status,
                    CompanyCode = (byte)TempGroupStatus,
                    CustomerID = CustomerID,
                    Privileges = (byte)Privileges,
                    PersonCode = PersonCode.Length <= 32 ? Encoding.ASCII.GetBytes(PersonCode.PadRight(32, ' ')) : Encoding.ASCII.GetBytes(PersonCode.Substring(0, 32)),
                    PersonName = PersonName.Length <= 32 ? Encoding.ASCII.GetBytes(PersonName.PadRight(32, ' ')) : Encoding.ASCII.GetBytes(PersonName.Substring(0, 32)),
                    IsVisitor = System.Convert.ToByte(IsVisitor),
                    IsPinMandatory = System.Convert.ToByte(IsPinMandatory),
                    PINNumber = Encoding.ASCII.GetBytes(PinNumber.ToString("X").PadLeft(6, '0')),
                    TimeZoneID = TimeZoneID,
                    DOB = DOB,
                    DOA = DOA,
                    GroupBytes = new byte[40],
                    GroupBytesHighBits = new byte[5]
                };
            // index is incremented before the high-bit step, so the group at 0-based list position
            // p uses flag bit p of the 40-bit mask. Example: group 300 at position 2 stores 44
            // (300 & 0xFF) in GroupBytes[2], then index becomes 3 and bit 2 of
            // GroupBytesHighBits[0] is set (0x04).
            int index = 0;
            foreach (var group in GroupNumbers ?? new List<ushort>())
            {
                credentialStruct.GroupBytes[index] = (byte)(group & 0xFF);

                index++;
                // Only groups above 255 need the ninth bit; for all others the flag stays 0 from
                // the freshly zeroed array.
                if (group > 0xFF)
                {
                    // Each case picks the flag byte for a block of eight positions and shifts by
                    // the offset within that block, so index 9 sets bit 0 of byte 1.
                    switch (index)
                    {
                        case int n when (n >= 1 && n <= 8):
                            credentialStruct.GroupBytesHighBits[0] |= (byte)(1 << (index - 1));
                            break;
                        case int n when (n >= 9 && n <= 16):
                            credentialStruct.GroupBytesHighBits[1] |= (byte)(1 << (index - 9));
                            break;
                        case int n when (n >= 17 && n <= 24):
                            credentialStruct.GroupBytesHighBits[2] |= (byte)(1 << (index - 17));
                            break;
                        case int n when (n >= 25 && n <= 32):
                            credentialStruct.GroupBytesHighBits[3] |= (byte)(1 << (index - 25));
                            break;
                        case int n when (n >= 33 && n <= 40):
                            credentialStruct.GroupBytesHighBits[4] |= (byte)(1 << (index - 33));
                            break;
                    }
                }
            }
            // With Pack = 1 the marshalled size is 177 bytes.
            return Utils.Serialize(credentialStruct, Marshal.SizeOf(credentialStruct));
        }
        /// <summary>
        /// Copies exactly the struct size from the front of data, ignoring any trailing bytes, then
        /// marshals it and passes the result to MapToAttributs. Short input returns false;
        /// exceptions are printed to the console and also return false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                CredentialStruct structureObject = new CredentialStruct();
                int size = Marshal.SizeOf(structureObject);
                if (data.Length < size)
                    return false;
                byte[] bytes = new byte[size];
                for (int i = 0; i < size; i++)
                    bytes[i] = data[i];

                object obj = structureObject;
                Deserialize(ref bytes, bytes.Length, structureObject.GetType(), ref obj);

                structureObject = (CredentialStruct)obj;
                MapToAttributs(structureObject);
                return true;
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
            }
            return false;
        }
        /// <summary>
        /// Copies structLen bytes into newly allocated unmanaged memory so that
        /// Marshal.PtrToStructure can build a boxed structType value, which comes back through
        /// DestObj. The memory is freed after the copy.
        /// </summary>
        private void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            IntPtr mem = Marshal.AllocHGlobal(structLen);
            Marshal.Copy(MyByteArray, 0, mem, structLen);
            DestObj = Marshal.PtrToStructure(mem, structType);
            Marshal.FreeHGlobal(mem);
        }
        private void MapToAttributs(CredentialStruct credentialStruct)
        {

        }

        /// <summary>
        /// Marks both dtValue and the epoch as Unspecified, so no time zone shift is applied: the
        /// clock reading is counted in whole seconds from the epoch, with fractions dropped.
        /// Example: one day after the epoch gives 86400.
        /// </summary>
        private uint ConvertToEpochTimestamp(DateTime dtValue)
        {
            DateTime unixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Unspecified);
            DateTime date = DateTime.SpecifyKind(dtValue, DateTimeKind.Unspecified);
            TimeSpan span = date - unixEpoch;
            return (uint)Math.Floor(span.TotalSeconds);
        }


        /// <summary>
        /// Builds the shorter record. Unlike MapToStruct, Privileges goes to AccessType,
        /// LimitedNumberOfUses to CardCount and the PIN is the raw number. EmpCode, CSN_MSB and
        /// SoftAntipassbackStatus are zero, and unlisted fields such as HardAntiPassback keep their
        /// default of zero.
        /// </summary>
        public byte[] MapToUserDBStruct()
        {

            // Reverse then Take(8) keeps the last eight card bytes, last first: a 16-byte b0..b15
            // yields b15..b8. The name is cut or padded to 17 ASCII bytes.
            UserDBStruct userDBStruct =
                new UserDBStruct
                {
                    CardNumber = CardNumber.Reverse().Take(8).ToArray(),
                    EnableTime = ConvertToEpochTimestamp(EnableTime),
                    DisableTime = ConvertToEpochTimestamp(DisableTime),
                    AccessType = (byte)Privileges,
                    WorkingDays = (byte)Status,
                    AccessRight = AccessRight,
                    SoftAntipassbackStatus = 0,
                    PersonName = PersonName.Length <= 17 ? Encoding.ASCII.GetBytes(PersonName.PadRight(17, ' ')) : Encoding.ASCII.GetBytes(PersonName.Substring(0, 17)),
                    EmpCode = new byte[8],
                    CSN_MSB = 0,
                    PIN = PinNumber,
                    TempGroupStatus = (byte)TempGroupStatus,
                    CardCount = LimitedNumberOfUses,
                    GroupBytes = new byte[40],
                    GroupBytesHighBits = new byte[5],
                };

            // Uses the same group packing as MapToStruct: one low byte per position, and a ninth
            // bit per position in the 5-byte mask.
            int groupIndex = 0;
            foreach (var group in GroupNumbers ?? new List<ushort>())
            {
                userDBStruct.GroupBytes[groupIndex] = (byte)(group & 0xFF);
                groupIndex++;
                if (group > 0xFF)
                {
                    switch (groupIndex)
                    {
                        case int n when (n >= 1 && n <= 8):
                            userDBStruct.GroupBytesHighBits[0] |= (byte)(1 << (groupIndex - 1));
                            break;
                        case int n when (n >= 9 && n <= 16):
                            userDBStruct.GroupBytesHighBits[1] |= (byte)(1 << (groupIndex - 9));
                            break;
                        case int n when (n >= 17 && n <= 24):
                            userDBStruct.GroupBytesHighBits[2] |= (byte)(1 << (groupIndex - 17));
                            break;
                        case int n when (n >= 25 && n <= 32):
                            userDBStruct.GroupBytesHighBits[3] |= (byte)(1 << (groupIndex - 25));
                            break;
                        case int n when (n >= 33 && n <= 40):
                            userDBStruct.GroupBytesHighBits[4] |= (byte)(1 << (groupIndex - 33));
                            break;
                    }
                }
            }
            return Utils.Serialize(userDBStruct, Marshal.SizeOf(userDBStruct));
        }
        /// <summary>
        /// Prints only the card number as uppercase hex with the dashes removed, so bytes 0x0A,
        /// 0x1B give "0A1B".
        /// </summary>
        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendLine("\t Card Number: " + BitConverter.ToString(CardNumber).Replace("-", ""));

            return stringBuilder.ToString();
        }

        #region Structs

        /// <summary>
        /// Pack = 1 places the fields back to back in declaration order with no padding; that order
        /// is the byte order of the record.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct CredentialStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] CardNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FacilityCode;
            [MarshalAs(UnmanagedType.U1)]
            public byte IssueLevel;
            [MarshalAs(UnmanagedType.U1)]
            public byte BitFormat;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 EnableTime;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DisableTime;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessRight;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessType;
            [MarshalAs(UnmanagedType.U1)]
            public byte WorkingDays;
            [MarshalAs(UnmanagedType.U1)]
            public byte CompanyCode;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 CustomerID;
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
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 40)]
            public byte[] GroupBytes;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] GroupBytesHighBits;
        }
        /// <summary>
        /// Reserved1, HardAntiPassback, GlobalAntiPassbackTimeTick and Reserved2 are never assigned
        /// by MapToUserDBStruct, so they go out as zero.
        /// </summary>
        public struct UserDBStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] CardNumber;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 EnableTime;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DisableTime;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessType;
            [MarshalAs(UnmanagedType.U1)]
            public byte WorkingDays;
            [MarshalAs(UnmanagedType.U1)]
            public byte AccessRight;
            [MarshalAs(UnmanagedType.U1)]
            public byte SoftAntipassbackStatus;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 17)]
            public byte[] PersonName;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] EmpCode;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 CSN_MSB;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PIN;
            [MarshalAs(UnmanagedType.U1)]
            public byte TempGroupStatus;
            [MarshalAs(UnmanagedType.U1)]
            public byte Reserved1;
            [MarshalAs(UnmanagedType.U1)]
            public byte HardAntiPassback;
            [MarshalAs(UnmanagedType.U1)]
            public byte CardCount;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 GlobalAntiPassbackTimeTick;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 40)]
            public byte[] GroupBytes;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] GroupBytesHighBits;
            [MarshalAs(UnmanagedType.U1)]
            public byte Reserved2;
        }
        #endregion
    }
}
