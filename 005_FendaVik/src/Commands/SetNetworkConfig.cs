/*
 * Sends a network configuration to the device and reads back a success flag and an error code. The
 * configuration holds a MAC, an IPv4 address, mask, gateway, two DNS servers and a DHCP flag.
 * MapToStruct packs the request into a 27-byte layout and writes each IPv4 address in reversed
 * byte order on little-endian hosts, and MapToAttributs undoes the same reversal when a
 * configuration is decoded. The byte-array constructor picks the 3-byte reply layout or the full
 * configuration layout by the DataType the header set, so a captured request can also be read back
 * into the properties.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class SetNetworkConfig : CommandBase
    {
        /// <summary>
        /// All six address properties must be non-null before MapToStruct builds a request. MAC
        /// fills a fixed six-byte field and each IPAddress fills a four-byte field, so IPv4
        /// addresses are expected.
        /// </summary>
        public PhysicalAddress MAC { get; set; }
        public IPAddress IPAddress { get; set; }
        public IPAddress SubnetMask { get; set; }
        public IPAddress DefaultGateway { get; set; }
        public IPAddress PrimaryDNS { get; set; }
        public IPAddress SecondaryDNS { get; set; }
        public bool IsDHCP { get; set; }
        public bool IsSuccess { get; private set; }
        public UInt16 ErrorCode { get; private set; }

        public SetNetworkConfig()
            : base(CommandTypes.SetNetworkConfig)
        {
            
            this.DataType = DataTypes.Request;
        }

        public SetNetworkConfig(byte[] data): base(data)
        {
            XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

        /// <summary>
        /// Request layout with Pack = 1: 6 MAC bytes, then five 4-byte addresses, then a one-byte
        /// DHCP flag, 27 bytes in all.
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

        /// <summary>
        /// Reply layout with Pack = 1: a one-byte success flag followed by a two-byte error code, 3
        /// bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct NetworkConfigStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;

        }

        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Request)
            {
                var request = new NetworkConfigStruct
                {
                    MAC = this.MAC.GetAddressBytes(),
                    IPAddress = ToPanelOrder(this.IPAddress),
                    SubnetMask = ToPanelOrder(this.SubnetMask),
                    DefaultGateway = ToPanelOrder(this.DefaultGateway),
                    PrimaryDNS = ToPanelOrder(this.PrimaryDNS),
                    SecondaryDNS = ToPanelOrder(this.SecondaryDNS),
                    IsDHCP = this.IsDHCP
                };

                return this.Serialize(request, Marshal.SizeOf(request));
            }

            // Non-request types have no outgoing payload and produce an empty array.
            return new byte[0];
        }

        private static byte[] ToPanelOrder(IPAddress address)
        {
            return BitConverter.IsLittleEndian ? address.GetAddressBytes().Reverse().ToArray() : address.GetAddressBytes();
        }
       


        private bool XDeserialize(byte[] data)
        {
            try
            {

                // A response is decoded with the 3-byte reply layout and any other type with the
                // 27-byte configuration layout. The chosen layout also sets the minimum payload
                // length checked below.
                object networkStruct = this.DataType == DataTypes.Response ? (object)new NetworkConfigStructReply() : new NetworkConfigStruct();
                int structLength = Marshal.SizeOf(networkStruct);
                if (data.Length < structLength)
                    return false;

                byte[] packet = new byte[structLength];
                for (int item = 0; item < structLength; item++)
                    packet[item] = data[item];
               
                // The boxed struct is passed by ref so Deserialize can replace it with the filled
                // instance. The pattern test then routes it to the mapper that matches its type.
                CommandBase.Deserialize(ref packet, packet.Length, networkStruct.GetType(), ref networkStruct);
                if (networkStruct is NetworkConfigStructReply reply)
                    MapToAttributs(reply);
                else
                    MapToAttributs((NetworkConfigStruct)networkStruct);
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
                return false;
            }
            return true;

        }

        private void MapToAttributs(NetworkConfigStruct networkStruct)
        {
            this.MAC = new PhysicalAddress(networkStruct.MAC);
            // On little-endian hosts each four-byte field is reversed back, mirroring
            // ToPanelOrder, so 10, 1, 168, 192 reads as 192.168.1.10.
            if (BitConverter.IsLittleEndian)
            {
                this.IPAddress = new IPAddress(networkStruct.IPAddress.Reverse().ToArray());
                this.SubnetMask = new IPAddress(networkStruct.SubnetMask.Reverse().ToArray());
                this.DefaultGateway = new IPAddress(networkStruct.DefaultGateway.Reverse().ToArray());
                this.PrimaryDNS = new IPAddress(networkStruct.PrimaryDNS.Reverse().ToArray());
                this.SecondaryDNS = new IPAddress(networkStruct.SecondaryDNS.Reverse().ToArray());
            }
            else
            {
                this.IPAddress = new IPAddress(networkStruct.IPAddress);
                this.SubnetMask = new IPAddress(networkStruct.SubnetMask);
                this.DefaultGateway = new IPAddress(networkStruct.DefaultGateway);
                this.PrimaryDNS = new IPAddress(networkStruct.PrimaryDNS);
                this.SecondaryDNS = new IPAddress(networkStruct.SecondaryDNS);
            }
            this.IsDHCP = networkStruct.IsDHCP;
           
        }

        private void MapToAttributs(NetworkConfigStructReply networkStruct)
        {
            this.IsSuccess = networkStruct.IsSuccess;
            this.ErrorCode = networkStruct.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            // A request prints the configuration. Every other type, including NotSupported, prints
            // the reply fields.
            if (this.DataType == DataTypes.Request)
            {
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "MAC", this.MAC));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "IP Address", this.IPAddress));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Subnet Mask", this.SubnetMask));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Default Gateway", this.DefaultGateway));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Primary DNS", this.PrimaryDNS));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Secondary DNS", this.SecondaryDNS));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Is DHCP", this.IsDHCP));
               
            }
            else
            {
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Is Success", IsSuccess));
                stringBuilder.AppendLine(String.Format("\t {0}: {1}", "Error Code", ErrorCode));
            }
            return stringBuilder.ToString();
        }
    }
}
