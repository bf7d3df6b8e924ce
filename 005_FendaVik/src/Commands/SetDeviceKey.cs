/*
 * Encodes a device-key request, or decodes either that request or the device's reply. A request is
 * an 18-byte block produced by MapToStruct: an enable flag, a 16-byte key and a one-byte duration.
 * The byte-array constructor skips the header, and XDeserialize then decodes the reply layout when
 * DataType is Response and the request layout for every other type. Finally it copies the decoded
 * fields onto properties.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    //message type 0xE9E9
    public class SetDeviceKey : CommandBase
    {
        #region - Attribute Summary
        public bool IsEnabled { get; set; }
        public byte[] Key { get; set; }
        public byte TimeDuration { get; set; }
        #endregion

        public bool IsSuccess { get; private set; }
        public UInt16 ErrorCode { get; private set; }
        public SetDeviceKey() : base(CommandTypes.SetDeviceKey) { DataType = DataTypes.Request; }
        public SetDeviceKey(byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                DevicekeyStruct c = new DevicekeyStruct()
                {
                    IsEnabled = IsEnabled,
                    Key = Key,
                    TimeDuration = TimeDuration,
                };

                // Key is serialized in its stored order; no byte reversal happens on this side.
                return Serialize(c, Marshal.SizeOf(c));

            }

            // Only requests are encoded; any other DataType yields an empty payload.
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Boxing into object lets one copy-and-decode path serve both layouts: 3 bytes for
                // the reply, 18 for the request.
                object keyStruct = DataType == DataTypes.Response ? (object)new DevicekeyStructReply() : new DevicekeyStruct();
                int recieveLen = Marshal.SizeOf(keyStruct);

                if (data.Length < recieveLen)
                {
                    return false;
                }

                byte[] recieveData = new byte[recieveLen];
                for (int i = 0; i < recieveLen; i++)
                {
                    recieveData[i] = data[i];
                }

                // keyStruct is passed by reference and replaced with the decoded box, whose
                // runtime type then selects the mapping below.
                Deserialize(ref recieveData, recieveData.Length, keyStruct.GetType(), ref keyStruct);

                if (keyStruct is DevicekeyStructReply reply)
                    MapToAttributs(reply);
                else
                    MapToAttributs((DevicekeyStruct)keyStruct);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            // A payload shorter than the selected layout has already returned false, before any
            // property changed.
            return true;
        }

        private void MapToAttributs(DevicekeyStruct keyStruct)
        {
            IsEnabled = keyStruct.IsEnabled;
            // Check if current endian are little-endian (Intel processors use little endian)
            if (BitConverter.IsLittleEndian)
            {
                // On a little-endian host the decoded key is reversed, so wire bytes 00 01 … 0F
                // end up as 0F … 01 00 in Key; a big-endian host keeps wire order.
                Key = ((byte[])keyStruct.Key).Reverse().ToArray();
            }
            else
            {
                Key = keyStruct.Key;
            }
            TimeDuration = keyStruct.TimeDuration;
        }

        private void MapToAttributs(DevicekeyStructReply keyStruct)
        {
            IsSuccess = keyStruct.IsSuccess;
            ErrorCode = keyStruct.ErrorCode;
        }

        public override string ToString()
        {
            var sb = new StringBuilder();

            if ((DataType == DataTypes.Request))
            {
                sb.AppendLine(string.Format("\t IsEnabled: {0}", IsEnabled));
                // BitConverter gives text such as 0A-1B, and replacing each dash yields 0x0A,
                // 0x1B; a null Key prints just 0x.
                sb.AppendLine(string.Format("\t Key: 0x{0}", BitConverter.ToString(Key ?? new byte[0]).Replace("-", ", 0x")));
                sb.AppendLine(string.Format("\t Time Duration In Minutes: {0}", TimeDuration));
            }
            else
            {
                sb.AppendLine(string.Format("\t Is Success: {0}", IsSuccess));
                sb.AppendLine(string.Format("\t Error Code: {0}", ErrorCode));
            }

            return sb.ToString();
        }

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

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DevicekeyStructReply
        {
            /// <summary>
            /// The reply is 3 bytes: a one-byte flag followed by a two-byte error code.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
    }
}
