/*
 * Decodes the periodic heartbeat a device sends. The frame constructor strips the header, copies
 * 103 payload bytes into a packed struct and maps them onto read-only properties. Unix second
 * counts become DateTime values and the 32-byte message becomes an ASCII string. MapToStruct
 * reverses that mapping for responses. For requests and unsupported types it returns a single zero
 * byte, so the body is never empty. ToString reports only the device time and the total user
 * count.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class Heartbeat : CommandBase
    {
        /// <summary>
        /// Packed layout: fifteen 4-byte counters (60 bytes), then a status byte, an 8-byte
        /// IOStatus, a 2-byte error code and 32 message bytes, 103 bytes in all. Pack = 1 places
        /// IOStatus at offset 61 with no alignment padding.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct HeartbeatStruct
        {
            [MarshalAs(UnmanagedType.U4)]  // Unix TimeStamp
            public UInt32 DeviceDateTime;

            [MarshalAs(UnmanagedType.U4)] // Unix TimeStamp
            public UInt32 DeviceUpTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount1;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount2;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 PendingTransactionCount3;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 TotalUsers;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 Reader1UserCount;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 Reader2UserCount;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 Reader3UserCount;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 Reader4UserCount;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 OfflineHTCTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 OfflineCTHTime;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 OfflineEU0Time;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 OfflineEU1Time;

            [MarshalAs(UnmanagedType.U4)]
            public UInt32 OfflineEU2Time;

            [MarshalAs(UnmanagedType.U1)]
            public byte CTHStatus;

            [MarshalAs(UnmanagedType.U8)]
            public UInt64 IOStatus;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 CriticalError;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] AdminMessage;
        }

        public Heartbeat() : base(CommandTypes.Heartbeat)
        {
            // As a request, this object serializes to a one-byte body via MapToStruct.
            DataType = FendaVik.Enums.DataTypes.Request;
        }

        public Heartbeat(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties
        public DateTime DeviceDateTime { get; private set; }
        public DateTime DeviceUpTime { get; private set; }
        public UInt32 PendingTransactionCount1 { get; private set; }
        public UInt32 PendingTransactionCount2 { get; private set; }
        public UInt32 PendingTransactionCount3 { get; private set; }
        public UInt32 TotalUsers { get; private set; }
        public UInt32 Reader1UserCount { get; private set; }
        public UInt32 Reader2UserCount { get; private set; }
        public UInt32 Reader3UserCount { get; private set; }
        public UInt32 Reader4UserCount { get; private set; }
        public UInt32 OfflineHTCTime { get; private set; }
        public UInt32 OfflineCTHTime { get; private set; }
        public UInt32 OfflineEU0Time { get; private set; }
        public UInt32 OfflineEU1Time { get; private set; }
        public UInt32 OfflineEU2Time { get; private set; }
        public byte CTHStatus { get; private set; }
        public UInt64 IOStatus { get; private set; }
        public UInt16 CriticalError { get; private set; }
        public string AdminMessage { get; private set; }
        #endregion

        protected override byte[] MapToStruct()
        {
            // Request and NotSupported both send new byte[1], a single zero byte, rather than an
            // empty body.
            if (DataType == DataTypes.Request || DataType == DataTypes.NotSupported)
                return new byte[1];

            var temp = new HeartbeatStruct()
            {
                DeviceDateTime = (UInt32)((DateTimeOffset)DeviceDateTime).ToUnixTimeSeconds(),
                DeviceUpTime = (UInt32)((DateTimeOffset)DeviceUpTime).ToUnixTimeSeconds(),
                PendingTransactionCount1 = PendingTransactionCount1,
                PendingTransactionCount2 = PendingTransactionCount2,
                PendingTransactionCount3 = PendingTransactionCount3,
                TotalUsers = this.TotalUsers,
                Reader1UserCount = this.Reader1UserCount,
                Reader2UserCount = this.Reader2UserCount,
                Reader3UserCount = this.Reader3UserCount,
                Reader4UserCount = this.Reader4UserCount,
                OfflineHTCTime = this.OfflineHTCTime,
                OfflineCTHTime = this.OfflineCTHTime,
                OfflineEU0Time = this.OfflineEU0Time,
                OfflineEU1Time = this.OfflineEU1Time,
                OfflineEU2Time = this.OfflineEU2Time,
                CTHStatus = this.CTHStatus,
                IOStatus = this.IOStatus,
                CriticalError = this.CriticalError,
                AdminMessage = Encoding.ASCII.GetBytes(AdminMessage)
            };

            return Serialize(temp, Marshal.SizeOf(temp));
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                var temp = new HeartbeatStruct();
                var dataLength = Marshal.SizeOf(temp);

                // A payload under 103 bytes returns false, leaving every property at its default
                // and AdminMessage null. The constructor does not look at the result.
                if (data.Length < dataLength)
                    return false;

                byte[] buf = new byte[dataLength];

                for (int i = 0; i < dataLength; i++)
                    buf[i] = data[i];

                object obj = temp;
                CommandBase.Deserialize(ref buf, buf.Length, temp.GetType(), ref obj);

                temp = (HeartbeatStruct)obj;
                MapToAttributs(temp);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(HeartbeatStruct heartbeatStruct)
        {
            // The DateTime property of DateTimeOffset returns the UTC clock time with Kind
            // Unspecified. For example, a count of 0 gives 1970-01-01 00:00:00.
            DeviceDateTime = DateTimeOffset.FromUnixTimeSeconds(heartbeatStruct.DeviceDateTime).DateTime;
            DeviceUpTime = DateTimeOffset.FromUnixTimeSeconds(heartbeatStruct.DeviceUpTime).DateTime;
            PendingTransactionCount1 = heartbeatStruct.PendingTransactionCount1;
            PendingTransactionCount2 = heartbeatStruct.PendingTransactionCount2;
            PendingTransactionCount3 = heartbeatStruct.PendingTransactionCount3;
            TotalUsers = heartbeatStruct.TotalUsers;
            Reader1UserCount = heartbeatStruct.Reader1UserCount;
            Reader2UserCount = heartbeatStruct.Reader2UserCount;
            Reader3UserCount = heartbeatStruct.Reader3UserCount;
            Reader4UserCount = heartbeatStruct.Reader4UserCount;
            OfflineHTCTime = heartbeatStruct.OfflineHTCTime;
            OfflineCTHTime = heartbeatStruct.OfflineCTHTime;
            OfflineEU0Time = heartbeatStruct.OfflineEU0Time;
            OfflineEU1Time = heartbeatStruct.OfflineEU1Time;
            OfflineEU2Time = heartbeatStruct.OfflineEU2Time;
            CTHStatus = heartbeatStruct.CTHStatus;
            IOStatus = heartbeatStruct.IOStatus;
            CriticalError = heartbeatStruct.CriticalError;
            // All 32 bytes are decoded, so a short message keeps its trailing zero bytes as '\0'
            // characters in the string.
            AdminMessage = Encoding.ASCII.GetString(heartbeatStruct.AdminMessage);
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            // Only two of the parsed values appear in the printed summary.
            sb.AppendLine(string.Format("\t {0}: {1}", "Device DateTime", DeviceDateTime));
            sb.AppendLine(string.Format("\t {0}: {1}", "Total Users", TotalUsers));

            return sb.ToString();
        }
    }
}
