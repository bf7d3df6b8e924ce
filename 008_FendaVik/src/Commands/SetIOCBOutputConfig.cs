/*
 * Builds the request that sets an IOCB output's number, timer and assigned schedule, and parses
 * the device's reply into a success flag and error code. The parameterless constructor marks the
 * instance as a request, the caller fills the three byte properties, and MapToStruct packs them
 * into a 3-byte payload. The byte-array constructor lets CommandBase handle the message header,
 * then passes the remaining bytes to XDeserialize. XDeserialize fills IsSuccess and ErrorCode only
 * when DataType is Response.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class SetIOCBOutputConfig : CommandBase
    {
        /// <summary>
        /// Request payload layout. Pack = 1 with three U1 fields gives exactly 3 bytes, in the
        /// order Number, Timer, AssignedSchedule, with no padding.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBOutputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;

            [MarshalAs(UnmanagedType.U1)]
            public byte Timer;

            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedSchedule;
        }

        /// <summary>
        /// Reply payload layout. The bool is marshalled as one byte and ErrorCode as two. Pack = 1
        /// keeps ErrorCode at offset 1, so the struct is 3 bytes; default packing would align it to
        /// offset 2 and expect 4.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBOutputConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        #region Properties
        public byte Number { get; set; }

        public byte Timer { get; set; }

        public byte AssignedSchedule { get; set; }

        public bool IsSuccess { get; set; }

        public ushort ErrorCode { get; set; }
        #endregion

        public SetIOCBOutputConfig() : base(CommandTypes.S2CSetIocbOutputConfig)
        {
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// Only the bytes after HeaderSize reach XDeserialize. Its result is discarded, so a short
        /// or failed reply leaves IsSuccess false and ErrorCode 0.
        /// </summary>
        public SetIOCBOutputConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(base.HeaderSize).ToArray());
        }

        #region Override
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                IOCBOutputConfigStruct iocbOutputConfigStruct = new IOCBOutputConfigStruct
                {
                    Number = this.Number,
                    Timer = this.Timer,
                    AssignedSchedule = this.AssignedSchedule,
                };
                return Serialize(iocbOutputConfigStruct, Marshal.SizeOf(iocbOutputConfigStruct));

            }
            // A non-request instance produces a one-byte payload holding zero.
            return new byte[1];
        }
        #endregion

        #region Private Methods
        private Boolean XDeserialize(Byte[] data)
        {
            try
            {
                // Only a Response is parsed. Any other DataType falls through to the final return
                // true with every property left at its default.
                if (this.DataType == DataTypes.Response)
                {
                    IOCBOutputConfigReplyStruct iocbOutputConfigReplyStruct = new IOCBOutputConfigReplyStruct();
                    Int32 replyStructSize = Marshal.SizeOf(iocbOutputConfigReplyStruct);
                    if (data.Length < replyStructSize)
                        return false;
                    Byte[] replyStructData = new Byte[replyStructSize];
                    for (Int32 i = 0; i < replyStructSize; i++)
                        replyStructData[i] = data[i];
                    // The struct is boxed so Deserialize can fill the object through ref; the cast
                    // after the call unboxes the filled copy.
                    Object replyObject = iocbOutputConfigReplyStruct;
                    Deserialize(ref replyStructData, replyStructData.Length, iocbOutputConfigReplyStruct.GetType(), ref replyObject);
                    iocbOutputConfigReplyStruct = (IOCBOutputConfigReplyStruct)replyObject;
                    MapToAttributs(iocbOutputConfigReplyStruct);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        private void MapToAttributs(IOCBOutputConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        #endregion       
        public override string ToString()
        {
            var sb = new StringBuilder();
            // Request and NotSupported output starts with the type name. Every non-Response case
            // then shows only Number, not Timer or AssignedSchedule.
            if (this.DataType == DataTypes.NotSupported || this.DataType == DataTypes.Request)
            {
                sb.AppendLine(DataType.ToString());
            }
            if (DataType == DataTypes.Response)
            {
                sb.AppendLine($"\t {"IsSuccess"}: {IsSuccess}");
                sb.AppendLine($"\t {"Error Code"}: {ErrorCode}");
            }
            else
            {
                sb.AppendLine($"\t {"Number"}: {Number}");
            }

            return sb.ToString();
        }
    }
}
