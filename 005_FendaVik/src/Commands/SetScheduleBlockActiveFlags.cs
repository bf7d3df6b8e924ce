/*
 * Encodes a request that sets which schedule blocks are active, and decodes the device's success
 * reply. The 64-byte Flags array holds one bit per block, 512 in total. MapToStruct counts the set
 * bits and writes that count as a two-byte field ahead of the array, giving a 66-byte payload. A
 * command built from bytes decodes its payload only when DataType is Response; it then reads a
 * 3-byte status and error code.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    //message type 0xA579
    public class SetScheduleBlockActiveFlags : CommandBase
    {
        /// <summary>
        /// Must stay non-null, because MapToStruct iterates it to count the active blocks.
        /// </summary>
        public byte[] Flags { get; set; } = new byte[64];

        public bool IsSuccess { get; set; }
        public UInt16 ErrorCode { get; set; }
        public SetScheduleBlockActiveFlags() : base(CommandTypes.SetScheduleBlockActiveFlags) { DataType = DataTypes.Request; }
        public SetScheduleBlockActiveFlags(byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // At most 64 × 8 = 512 bits can be set, which fits comfortably in a UInt16.
                UInt16 activeBlocks = 0;

                // determine number of active blocks for the second field
                foreach (Byte byteItem in Flags)
                {
                    byte bitItem = byteItem;
                    // Each pass clears the lowest set bit, so the loop runs once per set bit: 0x0B
                    // (1011) becomes 1010, then 1000, then 0, adding 3.
                    while (bitItem > 0)
                    {
                        // clear the least significant bit set
                        bitItem &= (byte)(bitItem - 1);
                        ++activeBlocks;
                    }
                }

                // The count is recomputed on each call, so it matches Flags as they are at
                // serialization time.
                ScheduleBlocksActiveFlagsStruct c = new ScheduleBlocksActiveFlagsStruct()
                {
                    NumberOfActiveBlocks = activeBlocks,
                    Flags = Flags,
                };

                return Serialize(c, Marshal.SizeOf(c));

            }

            // Non-request types yield a single zero byte, not an empty array.
            return new byte[1] {0};
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    ScheduleBlocksActiveFlags flags = new ScheduleBlocksActiveFlags();
                    // The reply layout is 3 bytes: one flag byte and a two-byte error code; a
                    // shorter payload returns false.
                    int recieveLen = Marshal.SizeOf(flags);

                    if (data.Length < recieveLen)
                    {
                        return false;
                    }

                    byte[] recieveData = new byte[recieveLen];
                    for (int i = 0; i < recieveLen; i++)
                    {
                        recieveData[i] = data[i];
                    }

                    object obj = flags;
                    Deserialize(ref recieveData, recieveData.Length, flags.GetType(), ref obj);
                    flags = (ScheduleBlocksActiveFlags)obj;

                    MapToAttributs(flags);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            // Reached for non-Response types, which return true without reading any data.
            return true;

        }

        private void MapToAttributs(ScheduleBlocksActiveFlags replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        public override string ToString()
        {
            var sb = new StringBuilder();

            if ((DataType == DataTypes.NotSupported) || (DataType == DataTypes.Request))
            {
                sb.AppendLine(DataType.ToString());
            }

            if (DataType == DataTypes.Response)
            {
                sb.AppendLine(string.Format("\t Is Success: {0}", IsSuccess));
                sb.AppendLine(string.Format("\t Error Code: {0}", ErrorCode));
            }
            else
            {
                // Shows the raw bytes as dash-separated hex such as 01-00-FF, not the computed
                // block count.
                sb.AppendLine("\t Flags: " + BitConverter.ToString(Flags));
            }

            return sb.ToString();
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleBlocksActiveFlagsStruct
        {
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 NumberOfActiveBlocks;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
            public byte[] Flags;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleBlocksActiveFlags
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
    }
}
