/*
 * Frames device commands as binary packets with three parts: a fixed 24-byte header, a body that
 * each subclass builds in MapToStruct, and a 5-byte footer holding a checksum and an end byte.
 * Serialize builds the body first, then the header, then the checksum, then the footer, because
 * TotalLength depends on the body length and the checksum covers header plus body. The static
 * Deserialize reads the header from received bytes and picks a subclass from the command type. It
 * then fills header and footer fields onto that subclass and checks the checksum of responses. All
 * struct conversion passes through unmanaged memory with Marshal, so field order and Pack = 1 fix
 * the wire layout.
 */
using System.Runtime.InteropServices;
using FendaVik.Enums;
using System;
using System.Linq;
using System.Net;
using System.ComponentModel.DataAnnotations;
using System.Net.NetworkInformation;

namespace FendaVik.Commands
{
    /// <summary>
    /// Base for the command classes below: subclasses supply the body bytes and are built either
    /// from a command type for sending or from received bytes.
    /// </summary>
    public abstract class CommandBase
    {
        /// <summary>
        /// Framing and version values written by the command-type constructor; a command built from
        /// received bytes takes these values from the header instead.
        /// </summary>
        private const byte _sop = 0xAA;
        private const byte _eop = 0xA0;
        private const DeviceTypes _deviceType = DeviceTypes.V4;
        private const byte _commandVersion = 0x02;
        private const byte _commandSubVersion = 0x00;

        /// <summary>
        /// The Command's Start of protocol
        /// </summary>
        public byte SOP { get; private set; }
        /// <summary>
        /// The Command's total length
        /// </summary>
        public ushort TotalLength { get; private set; }
        /// <summary>
        /// Request or Response
        /// </summary>
        public DataTypes DataType { get; set; }
        /// <summary>
        /// The Command's CommandType
        /// </summary>
        public CommandTypes CommandType { get; private set; }
        /// <summary>
        ///The Command's Device type
        /// </summary>
        public DeviceTypes DeviceType { get; private set; }
        /// <summary>
        ///The Command's Command version
        /// </summary>
        public byte CommandVersion { get; private set; }
        /// <summary>
        ///The Command's max Command Subversion
        /// </summary>
        public byte CommandSubVersion { get; private set; }
        /// <summary>
        ///The Command's SequenceID
        /// </summary>
        public byte SequenceID { get; set; }
        /// <summary>
        ///The Command's MAC
        /// </summary>
        public PhysicalAddress MAC { get; set; }
        /// <summary>
        ///The Command's IP
        /// </summary>
        public IPAddress IP { get; set; }
        /// <summary>
        ///The Command's ControllerAddress
        /// </summary>
        public UInt32 ControllerAddress { get; set; }
        /// <summary>
        ///The Command's Checksum
        /// </summary>
        public int CheckSum { get; private set; }
        /// <summary>
        ///The Command's EOP
        /// </summary>
        public byte EOP { get; private set; }

        /// <summary>
        /// Marshalled size of the header, 24 bytes with Pack = 1.
        /// </summary>
        internal int HeaderSize = Marshal.SizeOf(new MessageHeaderStruct());


        #region Memory Marshaling Structs

        /// <summary>
        /// Wire layout of the header: with Pack = 1 there is no padding, so the field sizes add up
        /// to 1+2+1+2+1+1+1+1+6+4+4 = 24 bytes, and field order here is byte order on the wire.
        /// </summary>
        [Serializable()]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct MessageHeaderStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte SOP;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 TotalLength;
            [MarshalAs(UnmanagedType.U1)]
            public byte DataType;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 CommandType;
            [MarshalAs(UnmanagedType.U1)]
            public byte DeviceType;
            [MarshalAs(UnmanagedType.U1)]
            public byte CommandVersion;
            [MarshalAs(UnmanagedType.U1)]
            public byte CommandSubVersion;
            [MarshalAs(UnmanagedType.U1)]
            public byte SequenceID;
            /// <summary>
            /// MAC and IP are inline arrays fixed at 6 and 4 bytes, so the header can only hold an
            /// IPv4 address.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public byte[] MAC;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] IP;
            [MarshalAs(UnmanagedType.U4)]
            public UInt32 ControllerAddress;
        }

        /// <summary>
        /// Footer of 4 checksum bytes and 1 end byte, 5 bytes in all, which the factory reads from
        /// the tail of received data.
        /// </summary>
        [Serializable()]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct MessageFooterStruct
        {
            [MarshalAs(UnmanagedType.U4)]
            public Int32 CheckSum;
            [MarshalAs(UnmanagedType.U1)]
            public byte EOP;
        }
        #endregion


        /// <summary>
        /// Base communication command
        /// </summary>
        /// <param name="commandType">Command to send to device</param>
        public CommandBase(CommandTypes commandType)
        {
            // DataType, SequenceID, MAC, IP and ControllerAddress are left for the caller; MAC and
            // IP must be assigned before Serialize because SerializeHeader reads their bytes.
            SOP = _sop;
            DeviceType = _deviceType;
            CommandVersion = _commandVersion;
            // FileUpload commands carry subversion 0x02; every other type uses the default
            // subversion.
            CommandSubVersion = commandType == CommandTypes.FileUpload ? (byte)0x02 : _commandSubVersion; //0x02
            EOP = _eop;
            CommandType = commandType;
        }

        /// <summary>
        /// Base communication command
        /// </summary>
        /// <param name="data">Byte array of data sent by device</param>
        public CommandBase(byte[] data)
        {
            //Length of header
            var header = new MessageHeaderStruct();
            int headerStructSize = Marshal.SizeOf(header);

            // Data shorter than the 24-byte header makes this constructor throw, whereas the
            // static Deserialize returns null for the same input.
            if (data.Length < headerStructSize)
            {
                throw new Exception("Not enough data");
            }

            //Deserializing header
            var headerArr = new byte[headerStructSize];
            // Only the header-sized prefix is copied; the body is left to the subclass and the
            // footer to the factory.
            for (int i = 0; i < headerStructSize; i++)
            {
                headerArr[i] = data[i];
            }
            object headerObj = header;
            // The boxed struct is passed by ref because Marshal.PtrToStructure creates a new boxed
            // value, which replaces it.
            Deserialize(ref headerArr, headerArr.Length, header.GetType(), ref headerObj);
            header = (MessageHeaderStruct)headerObj;

            // Only header fields are set here; CheckSum and EOP stay unset until the factory maps
            // the footer.
            MapToAttributs(header);
        }


        /// <summary>
        /// Serialize the command into a byte array
        /// </summary>
        public byte[] Serialize()
        {
            // The body is built first because its length is needed for TotalLength in the header.
            byte[] AttributteBuffer = MapToStruct();

            //Creating header
            byte[] HeaderBuffer = SerializeHeader(AttributteBuffer.Length);
            // The next step appends five zero bytes before checksumming because CalculateChecksum
            // skips the last five, so the sum covers exactly header plus body; the footer then
            // carries that result.
            byte[] MessageBuffer = HeaderBuffer.Concat(AttributteBuffer).ToArray();

            //Calculate Checksum
            CheckSum = CalculateChecksum(MessageBuffer.Concat(new byte[5]).ToArray());

            //Creating Footer
            byte[] FooterBuffer = SerializeFooter();

            MessageBuffer = MessageBuffer.Concat(FooterBuffer).ToArray();

            // The result is header, body and footer; for a 10-byte body that is 24 + 10 + 5 = 39
            // bytes.
            return MessageBuffer;
        }

        /// <summary>
        /// Serializes any struct into a byte array of the given length
        /// </summary>
        /// <param name="AStruct">Struct to serialize</param>
        /// <param name="structLen">length of output</param>
        /// <returns>byte array or null if expcetion</returns>
        public byte[] Serialize(object AStruct, int structLen)
        {
            // Copies the struct into a temporary unmanaged buffer of structLen bytes, then into a
            // managed array. structLen should match Marshal.SizeOf of the struct. Any exception
            // ends in a null return rather than a throw.
            try
            {
                IntPtr buffer = Marshal.AllocHGlobal(structLen);
                if (buffer == IntPtr.Zero)
                {
                    throw new System.Exception("Unable to allocate memory to marshal " + AStruct.ToString());
                }

                // false is passed because the buffer is freshly allocated and holds no earlier
                // structure to release.
                Marshal.StructureToPtr(AStruct, buffer, false);
                var resultBytes = new byte[structLen];
                Marshal.Copy(buffer, resultBytes, 0, structLen);
                Marshal.FreeHGlobal(buffer);

                return resultBytes;
            }
            catch (Exception ex)
            {
            }
            return null;
        }

        /// <summary>
        /// Factory method for creating a command based on received data.
        /// </summary>
        /// <param name="data">Byte array of data sent by device</param>
        /// <returns>Command</returns>
        public static CommandBase Deserialize(byte[] data)
        {
            //Length of command
            var header = new MessageHeaderStruct();
            int headerStructSize = Marshal.SizeOf(header);

            // A packet shorter than the header yields null rather than an exception, so callers
            // must check the result.
            if (data.Length < headerStructSize)
            {
                return null;
            }
            //Deserializing header
            var headerArr = new byte[headerStructSize];
            for (int i = 0; i < headerStructSize; i++)
            {
                headerArr[i] = data[i];
            }
            object structObj = header;
            Deserialize(ref headerArr, headerArr.Length, header.GetType(), ref structObj);
            header = (MessageHeaderStruct)structObj;

            //Mapping commandtype, this is done separately because it needs to be reversed
            CommandBase answer = null;
            // The command type is stored with its two bytes reversed from host order, so swapping
            // them back gives the enum value. For example, on a little-endian host the wire bytes
            // 01 02 are read as 0x0201, and after the swap they give 0x0102.
            var commandType = (CommandTypes)(UInt16)BitConverter.ToInt16(BitConverter.GetBytes(header.CommandType).Reverse().ToArray(), 0);


            // Each listed type builds its subclass from the full data. Types with a bare break are
            // recognised but leave answer null, and any other value is logged and also yields
            // null.
            switch (commandType)
            {
                case CommandTypes.SetDeviceConfig: answer = new SetDeviceConfig(data); break;
                case CommandTypes.SetPanelConfig: answer = new SetPanelConfig(data); break;
                case CommandTypes.SetDoorConfig: answer = new SetDoorConfig(data); break;
                case CommandTypes.SetReaderConfig: answer = new SetReaderConfig(data); break;
                case CommandTypes.SetInputConfig: answer = new SetInputConfig(data); break;
                case CommandTypes.SetOutputConfig: answer = new SetOutputConfig(data); break;
                case CommandTypes.SetIOCBInputConfig: answer = new SetIOCBInputConfig(data); break;
                case CommandTypes.SetIOCBOutputConfig: answer = new SetIOCBOutputConfig(data); break;
                case CommandTypes.GetDeviceConfig: answer = new GetDeviceConfig(data); break;
                case CommandTypes.SetSchedule: answer = new SetSchedule(data); break;                
                case CommandTypes.SetScheduleBlockActiveFlags: answer = new SetScheduleBlockActiveFlags(data); break;                
                case CommandTypes.FPIControl: answer = new FPIControl(data); break;
                case CommandTypes.ScheduleControl: answer = new ScheduleControl(data); break;
                case CommandTypes.ScheduleStatus: answer = new ScheduleStatus(data); break;
                case CommandTypes.SetGroupAccessLevels: answer = new SetGroupAccessLevels(data); break;
                case CommandTypes.TransactionPackage: answer = new TransactionPackage(data); break;
                case CommandTypes.SetCredential: answer = new SetCredentials(data); break;
                case CommandTypes.GetTransaction: answer = new GetTransaction(data); break;
                case CommandTypes.SetNetworkConfig: answer = new SetNetworkConfig(data); break;
                case CommandTypes.GetNetworkConfig: answer = new GetNetworkConfig(data); break;
                case CommandTypes.SetDeviceKey: answer = new SetDeviceKey(data); break;
                case CommandTypes.GetDeviceKey: answer = new GetDeviceKey(data); break;
                case CommandTypes.SetRTC: answer = new SetRTC(data); break;
                case CommandTypes.GetRTC: answer = new GetRTC(data); break;
                case CommandTypes.Status: answer = new Status(data); break;
                case CommandTypes.DoorStatus: answer = new DoorStatus(data); break;
                case CommandTypes.IOCBStatus: answer = new IOCBStatus(data); break;
                case CommandTypes.Heartbeat: answer = new Heartbeat(data); break;
                case CommandTypes.SetHoliday: answer = new SetHoliday(data); break;
                case CommandTypes.DoorOpenClose: answer = new DoorControl(data); break;
                case CommandTypes.InputPortAction: answer = new InputControl(data); break;
                case CommandTypes.IOCBInputPortAction: answer = new IOCBInputControl(data); break;
                case CommandTypes.IOCBOutputPortAction: answer = new IOCBOutputControl(data); break;
                case CommandTypes.OutputPortAction: answer = new OutputControl(data); break;
                case CommandTypes.Disconnect: answer = new Disconnect(data); break;
                case CommandTypes.FormatTxn: answer = new FormatTxn(data); break;
                case CommandTypes.DeviceReset: answer = new DeviceReset(data); break;
                case CommandTypes.DeviceReboot: answer = new DeviceReboot(data); break;
                case CommandTypes.FTP: answer = new FileTransferProtocol(data); break;
                case CommandTypes.FileUpload: answer = new FileUpload(data); break;
                case CommandTypes.Lockdown: answer = new Lockdown(data); break;
                case CommandTypes.ResetAntiPassback: answer = new ResetAntiPassback(data); break;
                case CommandTypes.ExtendedStatus: break;
                case CommandTypes.ScheduleCardData: break;
                case CommandTypes.HostLookup: break;
                case CommandTypes.SetScheduleDoorMode: break;
                case CommandTypes.SetServerConfig: break;
                case CommandTypes.SetParamters: break;
                case CommandTypes.SetNtpConfig: break;
                case CommandTypes.GetScheduleDoorMode: break;
                case CommandTypes.GetServerConfig: break;
                case CommandTypes.GetParamters: break;
                case CommandTypes.GetNtpConfig: break;
                case CommandTypes.WebPageEnabled: break;
                case CommandTypes.GetTransactionFromSequence: break;
                default:
                    {
                        // The "X" format prints the enum's numeric value in hex, since it has no
                        // matching name.
                        Console.WriteLine("Unknown Command: 0x" + commandType.ToString("X"));
                        break;
                    }
            }
            // The header is mapped again onto the subclass. The footer is then read from the last
            // 5 bytes of data, wherever the body ends.
            if (answer != null)
            {
                answer.MapToAttributs(header);

                //Length of footer
                var footer = new MessageFooterStruct();
                var footerStructSize = Marshal.SizeOf(footer);
                byte[] footerArr = new byte[0];
                if (data.Length < footerStructSize)
                {
                    return null;
                }
                // Skip keeps only the trailing footer-size bytes; for a 39-byte packet, the footer
                // is bytes 34 to 38.
                footerArr = data.Skip(data.Length - footerStructSize).ToArray();
                //Deserializing footer
                structObj = footer;
                Deserialize(ref footerArr, footerArr.Length, footer.GetType(), ref structObj);
                footer = (MessageFooterStruct)structObj;
                answer.MapToAttributs(footer);
            }

            // Only responses are checked, and a mismatch throws ValidationException rather than
            // returning null.
            if (answer != null && answer.DataType == DataTypes.Response)
            {
                if (!ValidateChecksum(answer, data))
                {
                    throw new ValidationException("Invalid checksum");
                }
            }

            return answer;
        }

        /// <summary>
        /// Copies structLen bytes from the array into unmanaged memory and marshals them into a new
        /// struct of structType, which is stored into DestObj. The array must hold at least
        /// structLen bytes.
        /// </summary>
        internal static void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            // -> Allocate the memory
            IntPtr Buffer = Marshal.AllocHGlobal(structLen);
            Marshal.Copy(MyByteArray, 0, Buffer, structLen);
            DestObj = Marshal.PtrToStructure(Buffer, structType);
            Marshal.FreeHGlobal(Buffer);
        }

        public override string ToString()
        {
            // A command prints as its command type name only.
            return CommandType.ToString();
        }

        /// <summary>
        /// Subclasses return the body bytes placed between header and footer; the length of this
        /// array sets TotalLength.
        /// </summary>
        protected abstract byte[] MapToStruct();

        #region Private methods

        /// <summary>
        /// Map properties from MessageHeaderStruct
        /// </summary>
        /// <param name="headerStruct"></param>
        private void MapToAttributs(MessageHeaderStruct headerStruct)
        {
            // Converts raw header fields into properties. Only CommandType is byte-swapped;
            // TotalLength and ControllerAddress keep the host byte order they were marshalled in.
            SOP = headerStruct.SOP;
            DataType = (DataTypes)headerStruct.DataType;
            CommandType = (CommandTypes)(UInt16)BitConverter.ToInt16(BitConverter.GetBytes(headerStruct.CommandType).Reverse().ToArray(), 0);
            TotalLength = headerStruct.TotalLength;
            DeviceType = (DeviceTypes)headerStruct.DeviceType;
            CommandVersion = headerStruct.CommandVersion;
            CommandSubVersion = headerStruct.CommandSubVersion;
            SequenceID = headerStruct.SequenceID;
            // MAC and IP are built straight from the 6 and 4 raw header bytes.
            MAC = new PhysicalAddress(headerStruct.MAC);
            IP = new IPAddress(headerStruct.IP);
            ControllerAddress = headerStruct.ControllerAddress;
        }

        /// <summary>
        /// Map properties from MessageFooterStruct
        /// </summary>
        /// <param name="footerStruct"></param>
        private void MapToAttributs(MessageFooterStruct footerStruct)
        {
            CheckSum = footerStruct.CheckSum;
            EOP = footerStruct.EOP;
        }

        /// <summary>
        /// Serialize header
        /// </summary>
        /// <param name="AttributteLength"></param>
        /// <returns></returns>
        private byte[] SerializeHeader(int AttributteLength)
        {
            var footer = new MessageFooterStruct();
            var footerSize = Marshal.SizeOf(footer);
            var header = new MessageHeaderStruct();
            int headerSize = Marshal.SizeOf(header);

            // TotalLength is header, body and footer sizes minus 3; for a 10-byte body, 24 + 10 +
            // 5 - 3 = 36. Convert.ToUInt16 throws OverflowException if the sum exceeds 65535.
            TotalLength = Convert.ToUInt16(headerSize + AttributteLength + footerSize - 3);

            //Initializing MessageHeader
            header.SOP = SOP;
            header.TotalLength = TotalLength;
            header.DataType = (byte)DataType;
            // Mirrors the read path: the command type's bytes are reversed from host order before
            // they are stored.
            header.CommandType = BitConverter.ToUInt16(BitConverter.GetBytes((UInt16)CommandType).Reverse().ToArray(), 0);
            header.DeviceType = (byte)DeviceType;
            header.CommandVersion = CommandVersion;
            header.CommandSubVersion = CommandSubVersion;
            header.SequenceID = SequenceID;
            // The header expects a 6-byte MAC and a 4-byte IPv4 address, both assigned before
            // Serialize runs.
            header.MAC = MAC.GetAddressBytes();
            header.IP = IP.GetAddressBytes();
            header.ControllerAddress = ControllerAddress;

            return Serialize(header, headerSize);
        }

        /// <summary>
        /// Serialize footer
        /// </summary>
        /// <returns></returns>
        private byte[] SerializeFooter()
        {
            //Initalizinf MessageFooter
            var footerStruct = new MessageFooterStruct();
            var footerStructSize = Marshal.SizeOf(footerStruct);
            // CheckSum must already be computed by Serialize before this runs, so the footer
            // carries the current sum.
            footerStruct.CheckSum = CheckSum;
            footerStruct.EOP = EOP;

            return Serialize(footerStruct, footerStructSize);
        }

        /// <summary>
        /// Calculates the checksum over all bytes except the last five
        /// </summary>
        private static int CalculateChecksum(byte[] data)
        {
            // For each counted byte, adds its XOR with the previous byte, using 0 before the
            // first. For example, bytes AA 00 10 give 170 + 170 + 16 = 356. Input of 5 bytes or
            // fewer sums to 0.
            int checksum = 0;
            int prev = 0;
            for (int i = 0; i < data.Length - 5; i++)
            {
                checksum += prev ^ data[i];
                prev = data[i];
            }
            return checksum;
        }

        /// <summary>
        /// Requests always pass, a null command fails, and for responses the stored CheckSum is
        /// compared with a sum recomputed from the raw bytes.
        /// </summary>
        internal static bool ValidateChecksum(CommandBase cmd, byte[] bytes)
        {
            try
            {
                if (cmd == null)
                {
                    return false;
                }
                if (cmd.DataType == DataTypes.Request)
                {
                    return true;
                }

                if (bytes.Count() < 4)
                {
                    return false;
                }

                // Dropping the last 4 bytes and appending 4 zeros keeps the length unchanged.
                // CalculateChecksum then skips the last 5, so it covers everything before the
                // footer, matching how Serialize computed the sum.
                var content = bytes.Take(bytes.Count() - 4).ToArray().Concat(new byte[4]).ToArray();
                int checksum = CalculateChecksum(content);
                return cmd.CheckSum == checksum;
            }
            catch (Exception ex)
            {
                // Any exception is logged and treated as a failed check.
                Console.WriteLine("ValidateChecksum: " + ex.ToString());
            }
            return false;
        }
        #endregion
    }
}
