/*
 * Models the set-network-configuration command. The parameterless constructor marks an instance as
 * a Request whose MAC, address, mask, gateway, DNS and DHCP properties are settable. The
 * byte-array constructor strips the header and decodes the device reply: the first three payload
 * bytes go through the base Deserialize into NetworkConfigStructReply, which supplies the success
 * flag and error code. NetworkConfigStruct describes a 27-byte layout of a MAC, five IPv4
 * addresses and a DHCP byte, and a MapToAttributs overload converts it into the public properties.
 * ToString chooses which group of properties to print from DataType.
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
    /// <summary>
    /// Set Network Configuration Command
    /// </summary>
    public class SetNetworkConfig : CommandBase
    {
        /// <summary>
        /// Command to set network configuration (Request)
        /// </summary>
        public SetNetworkConfig() : base(CommandTypes.SetNetworkConfigurationRequest)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Command to set network configuration (Response)
        /// </summary>
        /// <param name="data"></param>
        public SetNetworkConfig(byte[] data) : base(data)
        {
            // The result of XDeserialize is ignored. On a short or failed payload, IsSuccess stays
            // false and ErrorCode stays 0.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// MAC
        /// </summary>
        public PhysicalAddress MAC { get; set; }

        /// <summary>
        /// IP Address
        /// </summary>
        public IPAddress IPAddress { get; set; }

        /// <summary>
        /// Subnet Mask
        /// </summary>
        public IPAddress SubnetMask { get; set; }

        /// <summary>
        /// Default Gateway
        /// </summary>
        public IPAddress DefaultGateway { get; set; }

        /// <summary>
        /// Primary DNS
        /// </summary>
        public IPAddress PrimaryDNS { get; set; }

        /// <summary>
        /// Secondary DNS
        /// </summary>
        public IPAddress SecondaryDNS { get; set; }

        /// <summary>
        /// 1 to use DHCP or 0 static IP. 
        /// </summary>
        public bool IsDHCP { get; set; }

        /// <summary>
        /// Is Success
        /// </summary>
        public bool IsSuccess { get; private set; }

        /// <summary>
        /// Error Code
        /// </summary>
        public ushort ErrorCode { get; private set; }

        /// <inheritdoc />
        protected override byte[] MapToStruct()
        {
            // Returns an empty payload for every DataType.
            return new byte[0];
        }


        /// <summary>
        /// Pack = 1 lays the fields end to end as 6 + 4×5 + 1 = 27 bytes. Each ByValArray field
        /// marshals as exactly SizeConst bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct NetworkConfigStruct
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

            /// <summary>
            /// U1 marshals the bool as a single byte, and any nonzero byte reads as true.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsDHCP;
        }

        /// <summary>
        /// Holds a 1-byte success flag followed directly by a 2-byte error code. Pack = 1 removes
        /// the padding byte that would otherwise sit before the ushort, so Marshal.SizeOf is 3
        /// rather than 4.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct NetworkConfigStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                NetworkConfigStructReply networkStruct = new NetworkConfigStructReply();
                int headerLength = Marshal.SizeOf(networkStruct);

                // A payload shorter than 3 bytes returns false before any property is set.
                if (data.Length < headerLength)
                {
                    return false;
                }

                byte[] retArray = new byte[headerLength];

                // Only the first 3 bytes are copied, so trailing bytes are ignored.
                for (int i = 0; i < headerLength; i++)
                {
                    retArray[i] = data[i];
                }

                // The struct is boxed so Deserialize can replace it through the ref object
                // argument. It is cast back right after the call.
                object obj = networkStruct;
                Deserialize(ref retArray, retArray.Length, networkStruct.GetType(), ref obj);

                networkStruct = (NetworkConfigStructReply)obj;

                MapToAttributs(networkStruct);
            }
            catch (Exception exception)
            {
                // Exceptions are written to the console and turned into a false result instead of
                // propagating.
                System.Console.WriteLine(exception.ToString());
                return false;
            }

            return true;
        }

        private void MapToAttributs(NetworkConfigStruct networkStruct)
        {
            // PhysicalAddress wraps the 6 MAC bytes in the order they arrived.
            MAC = new PhysicalAddress(networkStruct.MAC);

            // IPAddress(byte[]) takes its bytes most significant first. On a little-endian host
            // each 4-byte field is therefore reversed first: wire bytes 1, 0, 168, 192 become
            // 192.168.0.1. On a big-endian host the bytes are passed in wire order. SizeConst = 4
            // guarantees the 4-byte length that IPAddress requires.
            if (BitConverter.IsLittleEndian)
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
            // Takes the DHCP byte as marshalled into a bool, so any nonzero value means DHCP.
            IsDHCP = networkStruct.IsDHCP;
        }

        /// <summary>
        /// Copies the reply's success flag and error code into properties that only decoding can
        /// set.
        /// </summary>
        private void MapToAttributs(NetworkConfigStructReply networkStruct)
        {
            IsSuccess = networkStruct.IsSuccess;
            ErrorCode = networkStruct.ErrorCode;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            // A Request prints the configuration properties; unset addresses interpolate as empty
            // text. Every other DataType prints the reply fields.
            if (DataType == DataTypes.Request)
            {
                sb.AppendLine($"\t {nameof(MAC)}: {MAC}");
                sb.AppendLine($"\t IP Address: {IPAddress}");
                sb.AppendLine($"\t Subnet Mask: {SubnetMask}");
                sb.AppendLine($"\t Default Gateway: {DefaultGateway}");
                sb.AppendLine($"\t Primary DNS: {PrimaryDNS}");
                sb.AppendLine($"\t Secondary DNS: {SecondaryDNS}");
                sb.AppendLine($"\t Is DHCP: {IsDHCP}");
            }
            else
            {
                sb.AppendLine($"\t Is Success: {IsSuccess}");
                sb.AppendLine($"\t Error Code: {ErrorCode}");
            }

            return sb.ToString();
        }
    }
}
