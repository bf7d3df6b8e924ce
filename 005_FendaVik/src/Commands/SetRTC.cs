/*
 * Sets the device clock. The request carries a force-update flag and a Unix timestamp taken from
 * the host clock at serialization time, and the response carries a success flag and an error code.
 * MapToStruct folds the hour and minute offset from the properties into that timestamp and sends
 * the offset fields themselves as zero. The byte-array constructor decodes only responses, reading
 * the 3-byte reply after the header.
 */
using System;
using System.Text;
using System.Linq;
using System.Runtime.InteropServices;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// This command is used to set the RTC in the device
    /// </summary>
    public class SetRTC : CommandBase
    {
        /// <summary>
        /// Force update if set to true, device will directly update time in RTC else check threshold set on device
        /// </summary>
        public bool IsForceUpdate { get; set; }
        /// <summary>
        /// Direction of the offset: 0 adds the offset to the time, any other value subtracts it
        /// </summary>
        public byte OffSetPlusMinus { get; set; }
        /// <summary>
        /// OffSet of hour to update the time
        /// </summary>
        public byte OffsetHr { get; set; }
        /// <summary>
        /// OffSet of Minute to update the time
        /// </summary>
        public byte OffsetMin { get; set; }
        /// <summary>
        /// Is time Updated in RTC Successfully
        /// </summary>
        public bool IsSuccess { get; set; }
        /// <summary>
        /// If Unsuccess Error  Code will the reason of update not happening
        /// </summary>
        public UInt16 ErrorCode { get; set; }

        public SetRTC()
            : base(CommandTypes.SetRTC)
        {
            
            this.DataType = DataTypes.Request;
        }

        public SetRTC(byte[] data): base(data)
        {
            XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

        /// <summary>
        /// Reply layout with Pack = 1: a one-byte success flag followed by a two-byte error code, 3
        /// bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct RTCStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// Request layout with Pack = 1: four single-byte fields followed by a four-byte timestamp,
        /// 8 bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct RTCStructRequest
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

        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Request)
            {
              
                // The time is read when MapToStruct runs, not when the command is constructed, so
                // it reflects the moment of serialization.
                Int64 TimeStamp = ((DateTimeOffset)DateTime.UtcNow).ToUnixTimeSeconds();
                // A direction of 0 adds the offset and any other value subtracts it. With OffsetHr
                // 2 and OffsetMin 30 the shift is 2×3600 + 30×60 = 9000 seconds. TimeSpan accepts
                // hours beyond 23 and minutes beyond 59, so any byte values still convert to
                // seconds.
                if (OffSetPlusMinus == 0)
                    TimeStamp +=  (Int32)(new TimeSpan(this.OffsetHr, this.OffsetMin, 0).TotalSeconds);
                else
                    TimeStamp -= (Int32)(new TimeSpan(this.OffsetHr, this.OffsetMin, 0).TotalSeconds);

                // The offset is already applied to TimeStamp, so the offset fields are sent as
                // zero. The 64-bit seconds value is narrowed to the 32-bit field.
                RTCStructRequest rtcStruct = new RTCStructRequest
                {
                    IsForceUpdate = Convert.ToByte(this.IsForceUpdate),
                   
                    OffSetPlusMinus = 0,
                    OffsetHr = 0,
                    OffsetMin = 0,
                    TimeStamp = (Int32)TimeStamp,
                };
                return Serialize(rtcStruct, Marshal.SizeOf(rtcStruct));
            }

            // Only requests have an outgoing payload.
            return new byte[0];
        }
       


        private bool XDeserialize(byte[] data)
        {
            try
            {
                
                // Non-response packets are not decoded and return false, leaving IsSuccess and
                // ErrorCode at their defaults.
                if (this.DataType == DataTypes.Response)
                {
                    RTCStructReply rtcStruct = new RTCStructReply();
                    int structLength = Marshal.SizeOf(rtcStruct);
                    if (data.Length < structLength)
                        return false;

                    byte[] packet = new byte[structLength];
                    for (int item = 0; item < structLength; item++)
                        packet[item] = data[item];

                    // The struct is boxed so Deserialize can return the filled instance through
                    // its ref object parameter, and the next line unboxes it.
                    object boxedStruct = rtcStruct;
                    CommandBase.Deserialize(ref packet, packet.Length, rtcStruct.GetType(), ref boxedStruct);
                    rtcStruct = (RTCStructReply)boxedStruct;
                    MapToAttributs(rtcStruct);
                    return true;
                }
              
            }
            catch(Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
                return false;
            }
            return false;
            
        }

        private void MapToAttributs(RTCStructReply rtcStruct)
        {
            this.IsSuccess = rtcStruct.IsSuccess;
            this.ErrorCode = rtcStruct.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            // NotSupported prints its name and then also reaches the request lines in the else
            // branch, because only Response takes the other branch.
            if(this.DataType == DataTypes.NotSupported)
                stringBuilder.AppendLine("\t " + this.DataType.ToString());

            if (this.DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine(string.Format("\t Is Success: {0}", this.IsSuccess));
                stringBuilder.AppendLine(string.Format("\t Error Code: {0}", this.ErrorCode));
            }
            else
            {
                stringBuilder.AppendLine(string.Format("\t Is Force Update: {0}", this.IsForceUpdate));

                stringBuilder.AppendLine("\t Plus Minus: " + (OffSetPlusMinus == 0 ? "+" : "-"));
                stringBuilder.AppendLine(string.Format("\t Offset Min: {0}", this.OffsetMin));
                stringBuilder.AppendLine(string.Format("\t Offset Hr: {0}", this.OffsetHr));
            }
            return stringBuilder.ToString();
        }

      
    }
}
