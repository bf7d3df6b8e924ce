/*
 * Models the device-status command. The parameterless constructor creates a Request with a
 * one-byte payload, and the byte-array constructor strips the header and decodes a fixed 158-byte
 * StatusStruct reply. XDeserialize copies exactly that many bytes and passes them to the base
 * Deserialize. MapToAttributs then turns the text fields into ASCII strings and the two time
 * fields into DateTime values from Unix seconds. It also byte-swaps every count field and wraps
 * the 8 IO bytes in an IOStatus. All properties have private setters, so decoding is the only way
 * they change, and ToString formats them one per line.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Request Status Command
    /// </summary>
    public class Status : CommandBase
    {
        /// <summary>
        /// Request Status Command
        /// </summary>
        public Status() : base(CommandTypes.StatusRequest)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Request Status Command
        /// </summary>
        /// <param name="data"></param>
        public Status(byte[] data) : base(data)
        {
            // The result of XDeserialize is discarded. A short or failed payload leaves the
            // strings and arrays null, the dates at their default and IOStatus null.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Device Name (32 characters) ASCII
        /// </summary>
        public string DeviceName { get; private set; }

        /// <summary>
        /// Firmware Version (16 characters) ASCII
        /// </summary>
        public string FirmwareVersion { get; private set; }

        /// <summary>
        /// Bootloader Version (16 characters) ASCII
        /// </summary>
        public string BootloaderVersion { get; private set; }

        /// <summary>
        /// Hardware Version (12 characters) ASCII
        /// </summary>
        public string HardwareVersion { get; private set; }

        /// <summary>
        /// REF Code  (4 characters) ASCII
        /// </summary>
        public string REFCode { get; private set; }

        /// <summary>
        /// Device Date Time
        /// </summary>
        public DateTime DeviceDateTime { get; private set; }

        /// <summary>
        /// Device Up Time
        /// </summary>
        public DateTime DeviceUpTime { get; private set; }

        /// <summary>
        /// Load Position
        /// </summary>
        public uint LoadPosition { get; private set; }

        /// <summary>
        /// Pending Transaction Count 1
        /// </summary>
        public uint PendingTransactionCount1 { get; private set; }

        /// <summary>
        /// Pending Transaction Count 2
        /// </summary>
        public uint PendingTransactionCount2 { get; private set; }

        /// <summary>
        /// Pending Transaction Count 3
        /// </summary>
        public uint PendingTransactionCount3 { get; private set; }

        /// <summary>
        /// Total Users
        /// </summary>
        public uint TotalUsers { get; private set; }

        /// <summary>
        /// Master User Count 1
        /// </summary>
        public uint MasterUserCount1 { get; private set; }

        /// <summary>
        /// Master User Count 2
        /// </summary>
        public uint MasterUserCount2 { get; private set; }

        /// <summary>
        /// Master User Count 3
        /// </summary>
        public uint MasterUserCount3 { get; private set; }

        /// <summary>
        /// Master User Count 4
        /// </summary>
        public uint MasterUserCount4 { get; private set; }

        /// <summary>
        /// Device Mode  (16 characters) ASCII
        /// </summary>
        public byte[] DeviceMode { get; private set; }

        /// <summary>
        /// IO Status 
        /// </summary>
        public IOStatus IOStatus { get; private set; }

        /// <summary>
        /// Command and response Version number (10 bytes)
        /// </summary>
        public byte[] CmdVersionTypes { get; private set; }

        /// <inheritdoc/>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // A request carries exactly one zero byte as its payload.
                return new byte[1];
            }
            else
            {
                // Other types serialize a freshly constructed StatusStruct, not the current
                // property values.
                StatusStruct statusStruct = new StatusStruct();
                return Serialize(statusStruct, Marshal.SizeOf(statusStruct));
            }
        }

        /// <summary>
        /// Pack = 1 lays the fields end to end: 80 bytes of text (32 + 16 + 16 + 12 + 4), eleven
        /// 4-byte integers at offsets 80 to 123, then 16 mode bytes, 8 IO bytes and 10 version
        /// bytes. That makes 158 bytes in all, the minimum payload XDeserialize accepts.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct StatusStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] DeviceName;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FirmwareVersion;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] BootLoaderVersion;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
            public byte[] HardwareVersion;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] REFCode;
            /// <summary>
            /// Holds seconds since the Unix epoch. It and DeviceUpTime are converted without the
            /// byte reversal applied to the count fields that follow.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public uint DeviceDateTime;
            [MarshalAs(UnmanagedType.U4)]
            public uint DeviceUpTime;
            [MarshalAs(UnmanagedType.U4)]
            public uint LoadPosition;
            [MarshalAs(UnmanagedType.U4)]
            public uint PendingTransactionCount1;
            [MarshalAs(UnmanagedType.U4)]
            public uint PendingTransactionCount2;
            [MarshalAs(UnmanagedType.U4)]
            public uint PendingTransactionCount3;
            [MarshalAs(UnmanagedType.U4)]
            public uint TotalUsers;
            [MarshalAs(UnmanagedType.U4)]
            public uint MasterUserCount1;
            [MarshalAs(UnmanagedType.U4)]
            public uint MasterUserCount2;
            [MarshalAs(UnmanagedType.U4)]
            public uint MasterUserCount3;
            [MarshalAs(UnmanagedType.U4)]
            public uint MasterUserCount4;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] DeviceMode;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] IOStatus;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public byte[] CmdVersionTypes;
        }

        /// <summary>
        /// Returns true only when a full 158-byte struct was decoded and mapped. Any failure
        /// returns false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                StatusStruct statusStruct = new StatusStruct();
                int headerLength = Marshal.SizeOf(statusStruct);

                // A payload under 158 bytes returns false and leaves every property unchanged.
                if (data.Length < headerLength)
                {
                    return false;
                }

                byte[] retArray = new byte[headerLength];

                // Copies just the struct-sized prefix, so any extra trailing bytes are ignored.
                for (int i = 0; i < headerLength; i++)
                {
                    retArray[i] = data[i];
                }

                // The struct is boxed so Deserialize can replace it through the ref object
                // argument, then unboxed on the next line.
                object obj = statusStruct;
                Deserialize(ref retArray, retArray.Length, statusStruct.GetType(), ref obj);

                statusStruct = (StatusStruct)obj;
                MapToAttributs(statusStruct);
            }
            catch (Exception exception)
            {
                // Exceptions are written to the console and reported as false, never rethrown.
                System.Console.WriteLine(exception.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(StatusStruct statusStruct)
        {
            // Only DeviceName has its trailing NUL padding trimmed. The other text fields keep
            // their full fixed width, so firmware text "1.2" followed by 13 zero bytes yields a
            // 16-character string that ends in 13 NUL characters.
            DeviceName = Encoding.ASCII.GetString(statusStruct.DeviceName).TrimEnd('\0');
            FirmwareVersion = Encoding.ASCII.GetString(statusStruct.FirmwareVersion);
            BootloaderVersion = Encoding.ASCII.GetString(statusStruct.BootLoaderVersion);
            HardwareVersion = Encoding.ASCII.GetString(statusStruct.HardwareVersion);
            REFCode = Encoding.ASCII.GetString(statusStruct.REFCode);
            // FromUnixTimeSeconds(...).DateTime gives the UTC clock value with Kind Unspecified;
            // for example, 86400 becomes 2 January 1970 00:00. DeviceUpTime goes through the same
            // conversion, so its value also appears as a date counted from 1970.
            DeviceDateTime = DateTimeOffset.FromUnixTimeSeconds(statusStruct.DeviceDateTime).DateTime;
            DeviceUpTime = DateTimeOffset.FromUnixTimeSeconds(statusStruct.DeviceUpTime).DateTime;
            // Reversing the bytes of the marshalled value swaps its byte order on any host. For
            // example, 0x01000000 becomes 1 and 0x0A000000 becomes 10. Each count field below uses
            // the same swap.
            LoadPosition = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.LoadPosition).Reverse().ToArray(), 0);
            PendingTransactionCount1 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount1).Reverse().ToArray(), 0);
            PendingTransactionCount2 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount2).Reverse().ToArray(), 0);
            PendingTransactionCount3 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount3).Reverse().ToArray(), 0);
            TotalUsers = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.TotalUsers).Reverse().ToArray(), 0);
            MasterUserCount1 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount1).Reverse().ToArray(), 0);
            MasterUserCount2 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount2).Reverse().ToArray(), 0);
            MasterUserCount3 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount3).Reverse().ToArray(), 0);
            MasterUserCount4 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount4).Reverse().ToArray(), 0);
            // DeviceMode and CmdVersionTypes keep the raw marshalled arrays of 16 and 10 bytes
            // without text decoding.
            DeviceMode = statusStruct.DeviceMode;
            // IOStatus is built from the 8 raw IO bytes of the reply.
            IOStatus = new IOStatus(statusStruct.IOStatus);
            CmdVersionTypes = statusStruct.CmdVersionTypes;
        }

        /// <summary>
        /// Formats every decoded property on its own tab-indented line. Null strings interpolate as
        /// empty text.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine($"\t Device Name: {DeviceName}");
            sb.AppendLine($"\t Firmware Version: {FirmwareVersion}");
            sb.AppendLine($"\t Bootloader Version: {BootloaderVersion}");
            sb.AppendLine($"\t Hardware Version: {HardwareVersion}");
            sb.AppendLine($"\t REF Code: {REFCode}");
            sb.AppendLine($"\t Device Date Time: {DeviceDateTime}");
            sb.AppendLine($"\t Device Up Time: {DeviceUpTime}");
            sb.AppendLine($"\t Load Position: {LoadPosition}");
            sb.AppendLine($"\t Pending Transaction Count 1: {PendingTransactionCount1}");
            sb.AppendLine($"\t Pending Transaction Count 2: {PendingTransactionCount2}");
            sb.AppendLine($"\t Pending Transaction Count 3: {PendingTransactionCount3}");
            sb.AppendLine($"\t Total Users: {TotalUsers}");
            sb.AppendLine($"\t Master User Count 1: {MasterUserCount1}");
            sb.AppendLine($"\t Master User Count 2: {MasterUserCount2}");
            sb.AppendLine($"\t Master User Count 3: {MasterUserCount3}");
            sb.AppendLine($"\t Master User Count 4: {MasterUserCount4}");
            // Interpolating a byte array prints its type name rather than its contents; the same
            // applies to CmdVersionTypes below.
            sb.AppendLine($"\t Device Mode: {DeviceMode}");
            // The null-conditional call yields empty text when decoding never created an IOStatus.
            sb.AppendLine($"\t IO Status: {IOStatus?.ToString()}");
            sb.AppendLine($"\t Cmd Version Types: {CmdVersionTypes}");

            return sb.ToString();
        }
    }
}
