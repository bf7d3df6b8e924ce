/*
 * Parses a device's status reply and builds the matching status request. A Status made with no
 * arguments is a request, and its payload is a single byte. A Status made from received bytes
 * skips the base class's HeaderSize bytes. It then copies the next 158 bytes into a packed struct
 * and turns the fields into strings, times, counts and an IOStatus. The struct's field order and
 * sizes are the wire layout, so reordering or resizing any field shifts every later value.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class Status : CommandBase
    {
        /// <summary>
        /// Pack = 1 with sequential layout means there is no padding and the fields sit back to
        /// back. That is 32+16+16+12+4 bytes of text, eleven 4-byte counters, and 16+8+10 bytes of
        /// arrays, 158 bytes in total.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct StatusStruct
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
            /// The marshaller reads these 4-byte integers in the machine's native byte order.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DeviceDateTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 DeviceUpTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 LoadPosition;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount1;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount2;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount3;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 TotalUsers;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 MasterUserCount1;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 MasterUserCount2;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 MasterUserCount3;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 MasterUserCount4;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] DeviceMode;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] IOStatus;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public byte[] CmdVersionTypes;
        }

        public string DeviceName { get; private set; }
        public string FirmwareVersion { get; private set; }
        public string BootloaderVersion { get; private set; }
        public string HardwareVersion { get; private set; }
        public string REFCode { get; private set; }
        public DateTime DeviceDateTime { get; private set; }
        public DateTime DeviceUpTime { get; private set; }
        public UInt32 LoadPosition { get; private set; }
        public UInt32 PendingTransactionCount1 { get; private set; }
        public UInt32 PendingTransactionCount2 { get; private set; }
        public UInt32 PendingTransactionCount3 { get; private set; }
        public UInt32 TotalUsers { get; private set; }
        public UInt32 MasterUserCount1 { get; private set; }
        public UInt32 MasterUserCount2 { get; private set; }
        public UInt32 MasterUserCount3 { get; private set; }
        public UInt32 MasterUserCount4 { get; private set; }
        public Byte[] DeviceMode { get; private set; }
        public IOStatus IOStatus { get; private set; }
        public Byte[] CmdVersionTypes { get; private set; }

        /// <summary>
        /// Builds an outgoing request; DataType Request makes MapToStruct produce a one-byte
        /// payload.
        /// </summary>
        public Status() : base(CommandTypes.Status)
        {
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// Only the bytes after HeaderSize reach the struct parser. The parse result is dropped, so
        /// a short or failing packet leaves the properties at their defaults: null strings, zero
        /// counts and default DateTimes.
        /// </summary>
        public Status(byte[] data) : base(data)
        {
            this.XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

        /// <summary>
        /// A request payload is one byte, which is zero because new arrays are zero-filled. Any
        /// other DataType gets a struct-sized block (158 bytes) from the base Serialize.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Request)
            {
                return new Byte[1];
            }
            else
            {
                var mystruct = new StatusStruct();
                var structsize = Marshal.SizeOf(mystruct);

                return this.Serialize(mystruct, structsize);
            }
        }

        /// <summary>
        /// Returns false without setting any property when fewer than 158 bytes arrive; bytes past
        /// 158 are ignored. Any exception from marshalling or mapping is written to the console and
        /// also gives false, which can leave the properties set before the throwing line while the
        /// rest keep their defaults.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                var mystruct = new StatusStruct();

                var headerSize = Marshal.SizeOf(mystruct);

                if (data.Length < headerSize)
                    return false;

                byte[] header = new byte[headerSize];

                for (int n = 0; n < headerSize; n++)
                    header[n] = data[n];

                //pass header to struct
                object obj = mystruct;
                // The base Deserialize fills the boxed struct from the copied bytes, and the cast
                // on the next line unboxes that filled copy.
                Deserialize(ref header, header.Length, mystruct.GetType(), ref obj);
                mystruct = (StatusStruct)obj;
                this.MapToAttributs(mystruct);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(StatusStruct statusStruct)
        {
            // Only the device name has its trailing NUL padding removed. The version and code
            // strings keep the NULs that fill their fixed widths: a 16-byte firmware field holding
            // "1.2" becomes "1.2" followed by 13 NUL characters.
            this.DeviceName = Encoding.ASCII.GetString(statusStruct.DeviceName).TrimEnd('\0');
            this.FirmwareVersion = Encoding.ASCII.GetString(statusStruct.FirmwareVersion);
            this.BootloaderVersion = Encoding.ASCII.GetString(statusStruct.BootLoaderVersion);
            this.HardwareVersion = Encoding.ASCII.GetString(statusStruct.HardwareVersion);
            this.REFCode = Encoding.ASCII.GetString(statusStruct.REFCode);

            // Both values are Unix seconds turned into a DateTime whose Kind is Unspecified and
            // whose clock reads UTC. Uptime goes through the same call, so 3600 seconds of uptime
            // shows as 1970-01-01 01:00:00.
            this.DeviceDateTime = DateTimeOffset.FromUnixTimeSeconds(statusStruct.DeviceDateTime).DateTime;
            this.DeviceUpTime = DateTimeOffset.FromUnixTimeSeconds(statusStruct.DeviceUpTime).DateTime;

            // GetBytes and ToUInt32 use the same byte order, so each counter equals its marshalled
            // field; 5 stays 5.
            this.LoadPosition = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.LoadPosition), 0);
            this.PendingTransactionCount1 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount1), 0);
            this.PendingTransactionCount2 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount2), 0);
            this.PendingTransactionCount3 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.PendingTransactionCount3), 0);

            this.TotalUsers = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.TotalUsers), 0);
            this.MasterUserCount1 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount1), 0);
            this.MasterUserCount2 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount2), 0);
            this.MasterUserCount3 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount3), 0);
            this.MasterUserCount4 = BitConverter.ToUInt32(BitConverter.GetBytes(statusStruct.MasterUserCount4), 0);

            // DeviceMode (16 bytes) and CmdVersionTypes (10 bytes) take the marshalled arrays as
            // they are, with no decoding. The 8 I/O bytes go to the IOStatus constructor instead.
            this.DeviceMode = statusStruct.DeviceMode;

            this.IOStatus = new IOStatus(statusStruct.IOStatus);

            this.CmdVersionTypes = statusStruct.CmdVersionTypes;

        }

        /// <summary>
        /// Writes one tab-indented "name: value" line per property, in struct order. DateTimes use
        /// the current culture's format, and the arrays and IOStatus appear as their own ToString
        /// returns.
        /// </summary>
        public override String ToString()
        {
            StringBuilder builder = new StringBuilder();

            builder.AppendLine(String.Format("\t {0}: {1}", "Device Name", this.DeviceName));
            builder.AppendLine(String.Format("\t {0}: {1}", "Firmware Version", this.FirmwareVersion));
            builder.AppendLine(String.Format("\t {0}: {1}", "Bootloader Version", this.BootloaderVersion));
            builder.AppendLine(String.Format("\t {0}: {1}", "Hardware Version", this.HardwareVersion));
            builder.AppendLine(String.Format("\t {0}: {1}", "REF Code", this.REFCode));
            builder.AppendLine(String.Format("\t {0}: {1}", "Device Date Time", this.DeviceDateTime));
            builder.AppendLine(String.Format("\t {0}: {1}", "Device Up Time", this.DeviceUpTime));
            builder.AppendLine(String.Format("\t {0}: {1}", "Load Position", this.LoadPosition));
            builder.AppendLine(String.Format("\t {0}: {1}", "Pending Transaction Count 1", this.PendingTransactionCount1));
            builder.AppendLine(String.Format("\t {0}: {1}", "Pending Transaction Count 2", this.PendingTransactionCount2));
            builder.AppendLine(String.Format("\t {0}: {1}", "Pending Transaction Count 3", this.PendingTransactionCount3));
            builder.AppendLine(String.Format("\t {0}: {1}", "Total Users", this.TotalUsers));
            builder.AppendLine(String.Format("\t {0}: {1}", "Master User Count 1", this.MasterUserCount1));
            builder.AppendLine(String.Format("\t {0}: {1}", "Master User Count 2", this.MasterUserCount2));
            builder.AppendLine(String.Format("\t {0}: {1}", "Master User Count 3", this.MasterUserCount3));
            builder.AppendLine(String.Format("\t {0}: {1}", "Master User Count 4", this.MasterUserCount4));
            builder.AppendLine(String.Format("\t {0}: {1}", "Device Mode", this.DeviceMode));
            builder.AppendLine(String.Format("\t {0}: {1}", "IO Status", this.IOStatus));
            builder.AppendLine(String.Format("\t {0}: {1}", "Cmd Version Types", this.CmdVersionTypes));

            return builder.ToString();
        }
    }
}
