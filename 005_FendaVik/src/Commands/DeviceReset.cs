/*
 * Builds and parses the device reset command, where a request carries one option byte and a
 * response carries a success flag and a 16-bit error code. The parameterless constructor prepares
 * an outgoing request, whose payload MapToStruct emits. The byte-array constructor passes the
 * packet to the base class, then XDeserialize decodes the payload after HeaderSize according to
 * the DataType the base set.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class DeviceReset : CommandBase
    {
        /// <summary>
        /// Factory reset response
        /// </summary>
        public bool IsSuccess { get; set; }
        /// <summary>
        /// If not success indicates the reason
        /// </summary>
        public UInt16 ErrorCode { get; set; }
        /// <summary>
        /// Factory reset options to be passed on request
        /// </summary>
        public FactoryResetOptions FactoryResetOption { get; set; } = FactoryResetOptions.CredentialsAndTransactionAreErased;

        public DeviceReset()
            : base(CommandTypes.DeviceReset)
        {
            this.DataType = DataTypes.Request;
        }

        public DeviceReset(byte[] data)
            : base(data)
        {
            // The decode result is discarded, so on short or failing input the properties keep
            // their defaults.
            XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

        /// <summary>
        /// Response layout, 3 bytes with Pack = 1: a one-byte flag followed directly by a two-byte
        /// error code, with no padding between them.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DeviceResetReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DeviceResetStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte FactoryResetOption;
        }

        protected override byte[] MapToStruct()
        {
            // The request payload is only the option byte, so every option value must fit in one
            // byte.
            return new byte[] { (byte)FactoryResetOption };
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {

                if (DataType == DataTypes.Response)
                {
                    DeviceResetReply deviceReset = new DeviceResetReply();
                    int structLength = Marshal.SizeOf(deviceReset);
                    // Fewer than 3 payload bytes leaves IsSuccess and ErrorCode unset, and any
                    // bytes past the first 3 are ignored because only structLength bytes are
                    // copied.
                    if (data.Length < structLength)
                        return false;

                    byte[] packet = new byte[structLength];
                    for (int item = 0; item < structLength; item++)
                        packet[item] = data[item];

                    // The struct is boxed so Deserialize can hand back the filled value through
                    // its ref object parameter, and it is unboxed on the line after the call.
                    object boxedStruct = deviceReset;
                    CommandBase.Deserialize(ref packet, packet.Length, deviceReset.GetType(), ref boxedStruct);
                    deviceReset = (DeviceResetReply)boxedStruct;
                    MapToAttributs(deviceReset);

                    return true;
                }
                else if(data.Length >= 1)
                {
                    this.FactoryResetOption = (FactoryResetOptions)data[0];
                }
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
                return false;
            }
            return false;

        }

        private void MapToAttributs(DeviceResetReply deviceResetReply)
        {
            this.IsSuccess = deviceResetReply.IsSuccess;
            this.ErrorCode = deviceResetReply.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            // Requests and unsupported packets print only their data type, and responses print the
            // reply fields; any other data type yields an empty string.
            if (this.DataType == DataTypes.NotSupported || this.DataType == DataTypes.Request)
                stringBuilder.AppendLine(string.Format("\t {0}", this.DataType.ToString()));

            if (this.DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine(string.Format("\t {0}: {1}", "IsSuccess", IsSuccess));
                stringBuilder.AppendLine(string.Format("\t {0}: {1}", "Error Code", ErrorCode));
            }
          
            return stringBuilder.ToString();
        }
    }
}
