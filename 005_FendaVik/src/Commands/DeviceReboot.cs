/*
 * Builds and parses the device reboot command. The parameterless constructor creates an outgoing
 * request, and MapToStruct gives it a payload of one zero byte. The byte-array constructor hands
 * the whole frame to the base class, then passes only the bytes after HeaderSize to XDeserialize.
 * For a response, XDeserialize copies the first three bytes into a packed reply struct and moves
 * its success flag and error code into the public properties. ToString reports either the data
 * type or those two values.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class DeviceReboot : CommandBase
    {
        public DeviceReboot() : base(CommandTypes.DeviceReboot)
        {
            DataType = DataTypes.Request;
        }

        public DeviceReboot(byte[] data) : base(data)
        {
            // The result of XDeserialize is discarded, so a short or failing payload leaves
            // IsSuccess false and ErrorCode 0.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        public bool IsSuccess { get; set; }

        public UInt16 ErrorCode { get; set; }

        protected override byte[] MapToStruct()
        {
            return new byte[1];
        }

        /// <summary>
        /// Maps a byte array received from Controller and creates
        /// a DeviceRebootReply object.
        /// </summary>
        /// <returns>True if the data was mapped</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Only replies carry data here; any other DataType falls through to return false
                // and leaves the properties untouched.
                if (DataType == DataTypes.Response)
                {
                    DeviceRebootReply deviceRebootReply = new DeviceRebootReply();
                    // With Pack = 1 the reply is 3 bytes: one flag byte, then two bytes of error
                    // code.
                    var dataLength = Marshal.SizeOf(deviceRebootReply);
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    // Only the struct's bytes are copied, so a 5-byte payload keeps bytes 0 to 2
                    // and ignores the rest.
                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = deviceRebootReply;
                    Deserialize(ref newByteArray, newByteArray.Length, deviceRebootReply.GetType(), ref tempStr);
                    deviceRebootReply = (DeviceRebootReply)tempStr;

                    MapToAttributs(deviceRebootReply);

                    return true;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(DeviceRebootReply deviceRebootReply)
        {
            IsSuccess = deviceRebootReply.IsSuccess;
            ErrorCode = deviceRebootReply.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
            {
                exportString.AppendLine($"\t {DataType.ToString()}");
            }

            if (DataType == DataTypes.Response)
            {
                exportString.AppendLine($"\t {"IsSuccess"}: {IsSuccess}");
                exportString.AppendLine($"\t {"Error Code"}: {ErrorCode}");
            }

            return exportString.ToString();
        }

        /// <summary>
        /// The field order and the U1/U2 sizes fix which payload bytes land in which property;
        /// reordering them shifts the mapping.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DeviceRebootReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
    }
}
