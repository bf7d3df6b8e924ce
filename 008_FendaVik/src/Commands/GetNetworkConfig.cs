/*
 * Parses a network configuration reply. The constructor that takes a frame strips the header and
 * copies the first 27 payload bytes into a packed struct. It then turns them into a
 * PhysicalAddress, five IPAddress values and a DHCP flag. The four-byte address fields are
 * reversed on little-endian hosts before they become IPAddress objects, but the MAC bytes are not.
 * An instance built without a frame is marked as a request with an empty body, and ToString prints
 * one labelled line per property.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class GetNetworkConfig : CommandBase
    {
        /// <summary>
        /// The packed layout holds 6 MAC bytes, five 4-byte address fields and 1 flag byte, 27
        /// bytes with no padding. Field order must match the payload exactly.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct NetworkConfigStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public byte[] MAC;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] IPAddress;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] SubnetMask;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] DefaultGateway;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] PrimaryDNS;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] SecondaryDNS;

            [MarshalAs(UnmanagedType.U1)]
            public bool IsDHCP;
        }

        public GetNetworkConfig() : base(CommandTypes.GetNetworkConfig)
        {
            DataType = DataTypes.Request;
        }

        public GetNetworkConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties
        public PhysicalAddress MAC { get; private set; } = null;
        public IPAddress IPAddress { get; private set; } = null;
        public IPAddress SubnetMask { get; private set; } = null;
        public IPAddress DefaultGateway { get; private set; } = null;
        public IPAddress PrimaryDNS { get; private set; } = null;
        public IPAddress SecondaryDNS { get; private set; } = null;
        public bool IsDHCP { get; private set; } = false;
        #endregion

        protected override byte[] MapToStruct()
        {
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                var temp = new NetworkConfigStruct();
                var dataLength = Marshal.SizeOf(temp);

                // A payload under 27 bytes makes this return false, so every address property
                // stays null and IsDHCP stays false. The constructor does not check the result.
                if (data.Length < dataLength)
                    return false;

                byte[] buf = new byte[dataLength];

                // Only the first 27 bytes are copied, so any trailing bytes in the payload are
                // ignored.
                for (int i = 0; i < dataLength; i++)
                    buf[i] = data[i];

                object obj = temp;
                CommandBase.Deserialize(ref buf, buf.Length, temp.GetType(), ref obj);

                temp = (NetworkConfigStruct)obj;
                MapToAttributs(temp);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(NetworkConfigStruct networkStruct)
        {
            // The MAC is used in payload order, with no endian reversal.
            MAC = new PhysicalAddress(networkStruct.MAC);

            if (System.BitConverter.IsLittleEndian)
            {
                IPAddress = new IPAddress(networkStruct.IPAddress.Reverse().ToArray());
                SubnetMask = new IPAddress(networkStruct.SubnetMask.Reverse().ToArray());
                DefaultGateway = new IPAddress(networkStruct.DefaultGateway.Reverse().ToArray());
                PrimaryDNS = new IPAddress(networkStruct.PrimaryDNS.Reverse().ToArray());
                SecondaryDNS = new IPAddress(networkStruct.SecondaryDNS.Reverse().ToArray());
            }
            else
            {
                IPAddress = new IPAddress(networkStruct.IPAddress);
                SubnetMask = new IPAddress(networkStruct.SubnetMask);
                DefaultGateway = new IPAddress(networkStruct.DefaultGateway);
                PrimaryDNS = new IPAddress(networkStruct.PrimaryDNS);
                SecondaryDNS = new IPAddress(networkStruct.SecondaryDNS);
            }

            IsDHCP = networkStruct.IsDHCP;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            // Before a successful parse the address properties are null, and string.Format prints
            // them as empty text.
            sb.AppendLine(string.Format("\t {0}: {1}", nameof(MAC), MAC));
            sb.AppendLine(string.Format("\t {0}: {1}", "IP Address", IPAddress));
            sb.AppendLine(string.Format("\t {0}: {1}", "Subnet Mask", SubnetMask));
            sb.AppendLine(string.Format("\t {0}: {1}", "Default Gateway", DefaultGateway));
            sb.AppendLine(string.Format("\t {0}: {1}", "Primary DNS", PrimaryDNS));
            sb.AppendLine(string.Format("\t {0}: {1}", "Secondary DNS", SecondaryDNS));
            sb.AppendLine(string.Format("\t {0}: {1}", "Is DHCP", IsDHCP));

            return sb.ToString();
        }
    }
}
