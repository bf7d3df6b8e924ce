/*
 * Reads the extended status block reported by a device. The byte-array constructor sets the
 * command type itself and passes the bytes to XDeserialize exactly as given, with no HeaderSize
 * skip and no branch on DataType. XDeserialize requires at least 550 bytes, the packed size of
 * StatusStruct. It copies exactly that many bytes, marshals them into the struct and hands the
 * struct to MapToAttributs. Any exception is written to the console and reported as false.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// ExtendedStatus
    /// </summary>
    public class ExtendedStatus : CommandBase
    {
        public ExtendedStatus() : base(CommandTypes.ExtendedStatus)
        {

        }

        public ExtendedStatus(byte[] data) : base(CommandTypes.ExtendedStatus)
        {
            XDeserialize(data);
        }
        
        protected override byte[] MapToStruct()
        {
            return null;
        }

        /// <summary>
        /// Maps a byte array received from Controller into a StatusStruct.
        /// </summary>
        /// <returns>True if the data was mapped</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                StatusStruct statusStruct = new StatusStruct();
                // The size adds up as follows: 80 bytes of name and version arrays, 48 bytes for
                // twelve four-byte counters, then 16, 8, 10, 116, 64 and 208 bytes, for a total of
                // 550.
                var dataLength = Marshal.SizeOf(statusStruct);
                // A shorter buffer returns false before anything is copied.
                if (data.Length < dataLength)
                {
                    return false;
                }

                byte[] newByteArray = new byte[dataLength];
                // Bytes beyond the first 550 are ignored.
                for (int i = 0; i < dataLength; i++)
                {
                    newByteArray[i] = data[i];
                }

                object tempStr = statusStruct;
                Deserialize(ref newByteArray, newByteArray.Length, statusStruct.GetType(), ref tempStr);
                statusStruct = (StatusStruct) tempStr;

                MapToAttributs(statusStruct);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return false;
            }

            return true;
        }

        private void MapToAttributs(StatusStruct statusStruct)
        {
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            return exportString.ToString();
        }

        /// <summary>
        /// Pack = 1 places the fields back to back with no padding, so each field's offset is the
        /// sum of the sizes before it; for example, REFCode starts at byte 80 and IOStatus at byte
        /// 144.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct StatusStruct
        {
            /// <summary>
            /// ByValArray with SizeConst makes each array an inline, fixed-length run of bytes that
            /// the marshaller fills with exactly that many bytes.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] DeviceName;
            
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FirmwareVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] BootLoaderVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
            public byte[] HardwareVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] VersionNumber;


            [MarshalAs(UnmanagedType.U4)]
            public UInt32 REFCode;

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

            /// <summary>
            /// Eight bytes; this is the only 64-bit field in the block.
            /// </summary>
            [MarshalAs(UnmanagedType.U8)]
            public UInt64 IOStatus;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public byte[] CmdVersionTypes;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 116)]
            public byte[] DeviceNetworkStatus;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
            public byte[] DeviceEthernetDataRx;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 208)]
            public byte[] DeviceCounterValues;
        }
    }
}
