/*
 * Parses a device key reply. The constructor that takes a raw frame drops the header, copies the
 * first 18 payload bytes into a packed struct and maps them onto read-only properties. On
 * little-endian hosts the key bytes are reversed along the way. An instance built without a frame
 * is marked as a request and gives an empty body through MapToStruct. ToString renders the parsed
 * values as tab-indented lines.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class GetDeviceKey : CommandBase
    {
        /// <summary>
        /// Pack = 1 keeps the layout free of padding: 1 flag byte, then 16 key bytes, then 1
        /// duration byte, 18 bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DevicekeyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsEnabled;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] Key;

            [MarshalAs(UnmanagedType.U1)]
            public byte TimeDuration;
        }

        public GetDeviceKey() : base(CommandTypes.GetDeviceKey)
        {
            DataType = DataTypes.Request;
        }

        public GetDeviceKey(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties
        public bool IsEnabled { get; private set; } = false;
        public byte[] Key { get; private set; }
        public byte TimeDuration { get; private set; } = 0;

        #endregion

        protected override byte[] MapToStruct()
        {
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                var temp = new DevicekeyStruct();
                var dataLength = Marshal.SizeOf(temp);

                // A payload shorter than 18 bytes returns false before anything is read, so the
                // properties keep their defaults and Key stays null. The constructor ignores this
                // return value.
                if (data.Length < dataLength)
                    return false;

                byte[] buf = new byte[dataLength];

                for (int i = 0; i < dataLength; i++)
                    buf[i] = data[i];

                object obj = temp;
                CommandBase.Deserialize(ref buf, buf.Length, temp.GetType(), ref obj);

                temp = (DevicekeyStruct)obj;
                MapToAttributs(temp);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(DevicekeyStruct keyStruct)
        {
            IsEnabled = keyStruct.IsEnabled;
            // On a little-endian host the 16 key bytes are stored reversed, so the first byte on
            // the wire becomes Key[15].
            if (System.BitConverter.IsLittleEndian)
                Key = keyStruct.Key.Reverse().ToArray();
            else
                Key = keyStruct.Key;
            TimeDuration = keyStruct.TimeDuration;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(string.Format("\t IsEnabled: {0}", IsEnabled));
            // BitConverter yields text like "0A-1B", and replacing each dash turns it into "0x0A,
            // 0x1B". A null Key prints only "0x".
            sb.AppendLine("\t Key: 0x" + BitConverter.ToString(Key ?? new byte[0]).Replace("-", ", 0x"));
            sb.AppendLine(string.Format("\t Time Duration In Minutes: {0}", TimeDuration));
            return sb.ToString();
        }
    }
}
