/*
 * Builds the set-real-time-clock request and decodes its reply. For a Request, MapToStruct
 * converts TimeStamp to Unix seconds and shifts it by OffsetHr and OffsetMin, in a direction
 * chosen by OffSetPlusMinus. It then serializes an 8-byte RTCStructRequest through the base
 * Serialize. The byte-array constructor strips the header and decodes a 3-byte RTCStructReply into
 * IsSuccess and ErrorCode, but only when DataType is Response. ToString prints the reply fields
 * for a Response and the request fields otherwise.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Set RTC Command
    /// </summary>
    public class SetRTC : CommandBase
    {
        // size 8 bytes

        /// <summary>
        /// Command to set RTC (Request)
        /// </summary>
        public SetRTC() : base(CommandTypes.SetRTCRequest)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Command to set RTC (Response)
        /// </summary>
        /// <param name="data"></param>
        public SetRTC(byte[] data) : base(data)
        {
            // The result of XDeserialize is discarded. A failed or non-response payload leaves
            // IsSuccess false and ErrorCode 0.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// 1 to force update.
        /// </summary>
        public bool IsForceUpdate { get; set; }

        /// <summary>
        /// Time Zone adjustment Plus/Minus.
        /// 0 (-), 1(+)
        /// </summary>
        public byte OffSetPlusMinus { get; set; }

        /// <summary>
        /// Time Zone adjustment Hr
        /// </summary>
        public byte OffsetHr { get; set; }

        /// <summary>
        /// Time Zone adjustment Min
        /// </summary>
        public byte OffsetMin { get; set; }

        /// <summary>
        /// Time stamp (UTC AND UNIX).
        /// </summary>
        public DateTime TimeStamp { get; set; }

        /// <summary>
        /// Is Success
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Error Code
        /// </summary>
        public ushort ErrorCode { get; set; }

        /// <inheritdoc />
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // DateTimeOffset(DateTime) follows the DateTime Kind. A Local or Unspecified value
                // is treated as local time and shifted by the machine offset before counting
                // seconds; a Utc value is counted as is.
                long unixTime = new DateTimeOffset(TimeStamp).ToUnixTimeSeconds();
                // A value of 0 adds the offset and any other value subtracts it. Example:
                // 1,000,000 seconds with OffsetHr 5 and OffsetMin 30 gives 1,019,800 when the flag
                // is 0 and 980,200 otherwise.
                if (OffSetPlusMinus == 0)
                    unixTime = unixTime + (int)TimeSpan.FromHours(OffsetHr).TotalSeconds + (int)TimeSpan.FromMinutes(OffsetMin).TotalSeconds;
                else
                    unixTime = unixTime - (int)TimeSpan.FromHours(OffsetHr).TotalSeconds - (int)TimeSpan.FromMinutes(OffsetMin).TotalSeconds;

                // Besides the already shifted time, the offset fields are also sent unchanged, and
                // IsForceUpdate becomes 1 or 0. In the default unchecked context the cast to int
                // keeps only the low 32 bits of unixTime.
                RTCStructRequest rTCStructRequest = new RTCStructRequest()
                {
                    IsForceUpdate = Convert.ToByte(IsForceUpdate),
                    OffSetPlusMinus = OffSetPlusMinus,
                    OffsetHr = OffsetHr,
                    OffsetMin = OffsetMin,
                    TimeStamp = (int)unixTime
                };

                return Serialize(rTCStructRequest, Marshal.SizeOf(rTCStructRequest));
            }
            // Any non-request DataType produces an empty payload.
            return new byte[0];
        }

        /// <summary>
        /// Pack = 1 makes this 3 bytes: a 1-byte flag then a 2-byte error code, which is also the
        /// smallest reply payload accepted.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct RTCStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        /// <summary>
        /// Pack = 1 gives four single bytes at offsets 0 to 3 and the 4-byte timestamp at offset 4,
        /// 8 bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct RTCStructRequest
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte IsForceUpdate;

            [MarshalAs(UnmanagedType.U1)]
            public byte OffSetPlusMinus;

            [MarshalAs(UnmanagedType.U1)]
            public byte OffsetHr;

            [MarshalAs(UnmanagedType.U1)]
            public byte OffsetMin;

            [MarshalAs(UnmanagedType.U4)]
            public int TimeStamp;
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Only a Response payload is decoded. Any other DataType falls through to the
                // final return false without touching the properties.
                if (DataType == DataTypes.Response)
                {
                    RTCStructReply rtcStruct = new RTCStructReply();
                    int headerLength = Marshal.SizeOf(rtcStruct);

                    // A reply payload shorter than 3 bytes returns false.
                    if (data.Length < headerLength)
                    {
                        return false;
                    }

                    // Only the first 3 bytes are copied, so any trailing payload bytes are
                    // ignored.
                    byte[] retArray = new byte[headerLength];

                    for (int i = 0; i < headerLength; i++)
                    {
                        retArray[i] = data[i];
                    }

                    object obj = rtcStruct;
                    Deserialize(ref retArray, retArray.Length, rtcStruct.GetType(), ref obj);

                    rtcStruct = (RTCStructReply)obj;

                    MapToAttributs(rtcStruct);

                    return true;
                }
            }
            catch (Exception exception)
            {
                // Exceptions are logged to the console and reported as false.
                System.Console.WriteLine(exception.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(RTCStructReply rtcStruct)
        {
            IsSuccess = rtcStruct.IsSuccess;
            ErrorCode = rtcStruct.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            // NotSupported prints its name first. It also fails the Response test below, so the
            // request fields are printed after it as well.
            if (DataType == DataTypes.NotSupported)
            {
                sb.AppendLine($"\t {DataType.ToString()}");
            }

            if (DataType == DataTypes.Response)
            {
                sb.AppendLine($"\t {nameof(IsSuccess)}: {IsSuccess}");
                sb.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                sb.AppendLine($"\t {nameof(IsForceUpdate)}: {IsForceUpdate}");
                sb.AppendLine($"\t Plus Minus: {OffSetPlusMinus}");
                sb.AppendLine($"\t Offset Min: {OffsetMin}");
                sb.AppendLine($"\t Offset Hr: {OffsetHr}");
                // Prints the stored TimeStamp, not the offset-adjusted value that MapToStruct
                // sends.
                sb.AppendLine($"\t Time Stamp (UTC): {TimeStamp}");
            }

            return sb.ToString();
        }
    }
}
