/*
 * Encodes a request that assigns group access levels for one reader, and decodes the device's
 * success reply. A request is 512 bytes: the reader number followed by 511 bytes of schedule
 * assignment. The reader number is fixed when the object is constructed. A command built from
 * bytes decodes its payload only when DataType is Response.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    //message type 0xA576
    public class SetGroupAccessLevels : CommandBase
    {
        #region - Attribute Summary
        public byte ReaderNumber { get; private set; }
        /// <summary>
        /// Defaults to 511 zero bytes, matching the fixed array size of the request layout.
        /// </summary>
        public byte[] ScheduleAssignment { get; set; } = new byte[511];
        #endregion

        public bool IsSuccess { get; set; }
        public UInt16 ErrorCode { get; set; }
        public SetGroupAccessLevels(byte readerNumber) : base(CommandTypes.SetGroupAccessLevels) 
        {
            DataType = DataTypes.Request;
            ReaderNumber = readerNumber;
        }
        /// <summary>
        /// ReaderNumber has a private setter and this path never sets it, so a decoded command
        /// keeps reader 0.
        /// </summary>
        public SetGroupAccessLevels(byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                GroupAccessLevelsStruct c = new GroupAccessLevelsStruct()
                {
                    ReaderNumber = ReaderNumber,
                    ScheduleAssignment = ScheduleAssignment
                };

                // With Pack = 1 the serialized request is 1 + 511 = 512 bytes.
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
                    GroupAccessLevelsReplyStruct replyStruct = new GroupAccessLevelsReplyStruct();
                    // The reply is 3 bytes: a one-byte flag and a two-byte error code; a shorter
                    // payload returns false.
                    int recieveLen = Marshal.SizeOf(replyStruct);

                    if (data.Length < recieveLen)
                    {
                        return false;
                    }

                    byte[] recieveData = new byte[recieveLen];
                    for (int i = 0; i < recieveLen; i++)
                    {
                        recieveData[i] = data[i];
                    }

                    object obj = replyStruct;
                    Deserialize(ref recieveData, recieveData.Length, replyStruct.GetType(), ref obj);
                    replyStruct = (GroupAccessLevelsReplyStruct)obj;

                    MapToAttributs(replyStruct);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            // Every non-Response type reaches here and returns true without reading any data.
            return true;

        }

        private void MapToAttributs(GroupAccessLevelsReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        public override string ToString()
        {
            var sb = new StringBuilder();

            // For NotSupported and Request the type name comes first; the else branch below then
            // adds the reader line for both, because it covers every non-Response type.
            if ((DataType == DataTypes.NotSupported) || (DataType == DataTypes.Request))
            {
                sb.AppendLine(DataType.ToString());
            }

            if (DataType == DataTypes.Response)
            {
                sb.AppendLine(string.Format("\t IsSuccess: {0}", IsSuccess));
                sb.AppendLine(string.Format("\t Error Code: {0}", ErrorCode));
            }
            else
            {
                sb.AppendLine(string.Format("\t Reader: {0}", ReaderNumber));
            }

            return sb.ToString();
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct GroupAccessLevelsStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderNumber;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 511)]
            public byte[] ScheduleAssignment;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct GroupAccessLevelsReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
    }
}
