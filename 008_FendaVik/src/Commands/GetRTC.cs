/*
 * Carries the device clock as a Unix second count plus a signed hour/minute offset. MapToStruct
 * applies the offset to TimeStamp before packing an 8-byte body. MapToAttributs undoes that shift
 * when parsing, so TimeStamp always holds the UTC instant. The parameterless constructor marks the
 * object as a response so that MapToStruct actually builds a body. The properties are settable so
 * a caller can fill them before sending.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    public class GetRTC : CommandBase
    {
        /// <summary>
        /// Packed layout: four single bytes (force flag, sign, hours, minutes) followed by a 4-byte
        /// second count, 8 bytes in total.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct RTCStruct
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
            public Int32 TimeStamp;
        }

        public GetRTC() : base(FendaVik.Enums.CommandTypes.GetRTC)
        {
            DataType = FendaVik.Enums.DataTypes.Response;
        }

        public GetRTC(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties
        public bool IsForceUpdate { get; set; }
        public byte OffSetPlusMinus { get; set; }
        public byte OffsetHr { get; set; }
        public byte OffsetMin { get; set; }
        public DateTime TimeStamp { get; set; }
        #endregion

        protected override byte[] MapToStruct()
        {
            if (DataType == FendaVik.Enums.DataTypes.Response)
            {
                // The cast to DateTimeOffset reads TimeStamp by its Kind. A Utc value is taken
                // as-is, while a Local or Unspecified value is treated as local time.
                Int64 unixTimeStamp = ((DateTimeOffset)TimeStamp).ToUnixTimeSeconds();
                // A sign byte of 0 adds the offset and any other value subtracts it. With OffsetHr
                // 5 and OffsetMin 30, a sign of 0 adds 19800 seconds to the sent count.
                if (OffSetPlusMinus == 0)
                    unixTimeStamp += (int)new TimeSpan(OffsetHr, OffsetMin, 0).TotalSeconds;
                else
                    unixTimeStamp -= (int)new TimeSpan(OffsetHr, OffsetMin, 0).TotalSeconds;

                var temp = new RTCStruct()
                {
                    IsForceUpdate = Convert.ToByte(IsForceUpdate),
                    OffSetPlusMinus = OffSetPlusMinus,
                    OffsetHr = OffsetHr,
                    OffsetMin = OffsetMin,
                    TimeStamp = (int)unixTimeStamp
                };

                return Serialize(temp, Marshal.SizeOf(temp));
            }

            // Any data type other than Response contributes an empty body.
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                var temp = new RTCStruct();
                var dataLength = Marshal.SizeOf(temp);

                // A payload shorter than 8 bytes returns false, and the properties keep their
                // defaults.
                if (data.Length < dataLength)
                    return false;

                byte[] buf = new byte[dataLength];

                for (int i = 0; i < dataLength; i++)
                    buf[i] = data[i];

                object obj = temp;
                CommandBase.Deserialize(ref buf, buf.Length, temp.GetType(), ref obj);

                temp = (RTCStruct)obj;
                MapToAttributs(temp);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(RTCStruct rtcStruct)
        {
            IsForceUpdate = Convert.ToBoolean(rtcStruct.IsForceUpdate);
            OffSetPlusMinus = rtcStruct.OffSetPlusMinus;
            OffsetHr = rtcStruct.OffsetHr;
            OffsetMin = rtcStruct.OffsetMin;

            Int64 unixTimeStamp = rtcStruct.TimeStamp;
            // This is the inverse of MapToStruct: a sign of 0 subtracts the offset here. A time
            // sent with +5:30 therefore reads back as the same instant.
            if (OffSetPlusMinus == 0)
                unixTimeStamp -= (int)new TimeSpan(OffsetHr, OffsetMin, 0).TotalSeconds;
            else
                unixTimeStamp += (int)new TimeSpan(OffsetHr, OffsetMin, 0).TotalSeconds;
            // UtcDateTime gives a DateTime with Kind Utc, which converts back unchanged if this
            // object is serialized again.
            TimeStamp = DateTimeOffset.FromUnixTimeSeconds(unixTimeStamp).UtcDateTime;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            if (DataType == FendaVik.Enums.DataTypes.NotSupported)
            {
                sb.AppendLine(string.Format("\t {0}", DataType.ToString()));
            }

            // Field values are printed only for responses. Other data types print just the
            // DataType name.
            if (DataType == FendaVik.Enums.DataTypes.Response)
            {
                sb.AppendLine(string.Format("\t {0}: {1}", nameof(IsForceUpdate), IsForceUpdate));
                sb.AppendLine(string.Format("\t {0}: {1}", "Plus Minus", OffSetPlusMinus));
                sb.AppendLine(string.Format("\t {0}: {1}", "Offset Min", OffsetMin));
                sb.AppendLine(string.Format("\t {0}: {1}", "Offset Hr", OffsetHr));
                sb.AppendLine(string.Format("\t {0}: {1}", "Time Stamp (UTC)", TimeStamp));
            }
            else
            {
                sb.AppendLine(string.Format("\t {0}: {1}", nameof(DataType), DataType.ToString()));
            }

            return sb.ToString();
        }
    }
}
