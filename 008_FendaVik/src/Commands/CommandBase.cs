/*
 * Frames controller commands as byte messages: a packed 24-byte header, a command-specific payload
 * and a 5-byte footer holding a checksum and an end-of-packet byte. Outgoing commands are built
 * with the CommandTypes constructor and filled in by the subclass. Serialize then asks the
 * subclass's MapToStruct for the payload, sizes the header from it, checksums header and payload,
 * and appends the footer. Incoming bytes go through the static Deserialize, which reads the header
 * to find the command type, passes the whole array to the matching subclass constructor, and then
 * fills in header and footer values. Structures move to and from bytes by being copied through
 * unmanaged memory with Marshal.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using FendaVik.Enums;
using FendaVik.Utilities;

namespace FendaVik.Commands
{
	public abstract class CommandBase 
	{
		/// <summary>
		/// With Pack = 1 there is no padding, so the header is exactly 24 bytes: SOP 1, TotalLength
		/// 2, DataType 1, CommandType 2, four single bytes, MAC 6, IP 4 and ControllerAddress 4.
		/// </summary>
		[Serializable]
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct MessageHeaderStruct
		{
			[MarshalAs(UnmanagedType.U1)]
			public byte SOP;
			/// <summary>
			/// Marshalled in the host's byte order, unlike CommandType, whose bytes are swapped
			/// when written and read.
			/// </summary>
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
			
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			public byte[] MAC;
			
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public byte[] IP;
			
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 ControllerAddress;
		}

		/// <summary>
		/// Five bytes: a 4-byte checksum then EOP. On receipt these are taken from the last five
		/// bytes of the message.
		/// </summary>
		[Serializable]
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct MessageFooterStruct
		{
			[MarshalAs(UnmanagedType.U4)]
			public int CheckSum;
			[MarshalAs(UnmanagedType.U1)]
			public byte EOP;
		}

		#region Constants
		const byte _sop = 0xAA; //static Start of Packet for communication with LibCommLayer.dll
		const byte _eop = 0xA0; //static End of Packet for communication with LibCommLayer.dll
		/// <summary>
		/// These values go into every command built with the CommandTypes constructor; the
		/// byte-array constructor overwrites them with the received header.
		/// </summary>
		const DeviceTypes _deviceType = DeviceTypes.V4;
		const byte _commandVersion = 0x02;
		const byte _commandSubVersion = 0x00;

		#endregion
		
		#region Properties
		public byte SOP { get; private set; }
        public UInt16 TotalLength { get; private set; }

		public DataTypes DataType { get; set; }
        public CommandTypes CommandType { get; private set; }
        public DeviceTypes DeviceType { get; private set; }
        public byte CommandVersion { get; private set; }
        public byte CommandSubVersion { get; private set; }
        public byte SequenceID { get; set; }
        public PhysicalAddress MAC { get; set; }
        public IPAddress IP { get; set; }
        public UInt32 ControllerAddress { get; set; }

        public int CheckSum { get; private set; }
        public byte EOP { get; private set; }
		#endregion

		/// <summary>
		/// Always 24. Subclasses skip this many bytes of received data to reach their payload.
		/// </summary>
		internal int HeaderSize = Marshal.SizeOf(typeof(MessageHeaderStruct));

		/// <summary>
		/// Sets only the fixed framing values and the command type. DataType, SequenceID, MAC, IP
		/// and ControllerAddress are left to the caller, and MAC and IP must be set before
		/// Serialize because SerializeHeader reads their bytes.
		/// </summary>
		public CommandBase(CommandTypes commandType)
		{
			SOP = _sop;
			DeviceType = _deviceType;
			CommandVersion = _commandVersion;
			CommandSubVersion = _commandSubVersion;
			EOP = _eop;

			CommandType = commandType;
		}

        /// <summary>
        /// Parses only the header from the first 24 bytes and throws if the array is shorter.
        /// CheckSum and EOP stay unset here; the static Deserialize fills them from the footer
        /// afterwards.
        /// </summary>
        public CommandBase(byte[] data)
        {
			MessageHeaderStruct structHeader = new MessageHeaderStruct();
			int structSize = Marshal.SizeOf(structHeader);

			// initial minimum data length
			if (data.Length < structSize)
			    throw new Exception("Not enough data");

			byte[] structBytes = new byte[structSize];
			object myCommand = structHeader;

			for (int i = 0; i < structSize; i++)
				structBytes[i] = data[i];

			Deserialize(ref structBytes, structBytes.Length, structHeader.GetType(), ref myCommand);
			structHeader = (MessageHeaderStruct)myCommand;

            MapToAttributs(structHeader);
        }

		/// <summary>
		/// The returned array's length feeds TotalLength, so it must be exactly the payload that
		/// gets sent.
		/// </summary>
		protected abstract byte[] MapToStruct();

        /// <summary>
        /// The payload must be built first because the header's TotalLength depends on its length.
        /// The checksum must be computed before the footer is serialized because the footer carries
        /// it.
        /// </summary>
        public byte[] Serialize()
        {
			var attributeData = MapToStruct();

			var headerData = SerializeHeader(attributeData.Length);

			var sendData = headerData.Concat(attributeData).ToArray();

            // The five appended zero bytes match the footer length, and CalculateChecksum stops
            // five bytes before the end, so only the header and payload are summed.
            CheckSum = CalculateChecksum(sendData.Concat(new byte[5]).ToArray());

            var footerData = SerializeFooter();

			sendData = sendData.Concat(footerData).ToArray();

			return sendData;
        }
        
        /// <summary>
        /// Copies the structure into an unmanaged buffer of structLen bytes and back into a managed
        /// array. Callers pass Marshal.SizeOf of the struct so the buffer fits it exactly. Any
        /// exception is caught and null is returned.
        /// </summary>
        public byte[] Serialize(Object AStruct, int structLen)
		{
			try
			{
				IntPtr VoidPtr = Marshal.AllocHGlobal(structLen);

				if (VoidPtr == IntPtr.Zero)
				{
					throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());
				}

				Marshal.StructureToPtr(AStruct, VoidPtr, false);

				// 3. Destination Byte Array for VoidPtr
				byte[] MyByteArray = new byte[structLen];  //  must be at least this length to preserve array order


				Marshal.Copy(VoidPtr, MyByteArray, 0, structLen);
				Marshal.FreeHGlobal(VoidPtr);

				return MyByteArray;
			}
			catch (Exception)
			{

			}
			return null;
		}

        /// <summary>
        /// Returns null when data is shorter than the header, and also when the command type has no
        /// class built here.
        /// </summary>
        public static CommandBase Deserialize(byte[] data)
        {

			MessageHeaderStruct structHeader = new MessageHeaderStruct();
			int structSize = Marshal.SizeOf(structHeader);
			if (data.Length < structSize)
				return null;

			byte[] structBytes = new byte[structSize];
			object myCommand = structHeader;

			for (int i = 0; i < structSize; i++)
				structBytes[i] = data[i];

			Deserialize(ref structBytes, structBytes.Length, structHeader.GetType(), ref myCommand);
			structHeader = (MessageHeaderStruct)myCommand;
			CommandBase command = null;
            // Reverses the two command-type bytes before converting, undoing the swap made in
            // SerializeHeader. On a little-endian host, wire bytes 0x01 0x02 give the value
            // 0x0102.
            var commandType = (CommandTypes)(UInt16)BitConverter.ToInt16(BitConverter.GetBytes(structHeader.CommandType).Reverse().ToArray(), 0);

            switch (commandType)
            {
                case CommandTypes.SetDeviceConfig:
                    command = new SetDeviceConfig(data);
                    break;
                case CommandTypes.SetPanelConfig:
                    command = new SetPanelConfig(data);
                    break;
                case CommandTypes.SetDoorConfig:
                    command = new SetDoorConfig(data);
                    break;
                case CommandTypes.SetReaderConfig:
                    command = new SetReaderConfig(data);
                    break;
                case CommandTypes.SetInputConfig:
                    command = new SetInputConfig(data);
                    break;
                case CommandTypes.SetOutputConfig:
                    command = new SetOutputConfig(data);
                    break;
                case CommandTypes.SetIOCBInputConfig:
                    command = new SetIOCBInputConfig(data);
                    break;
                case CommandTypes.SetIOCBOutputConfig:
                    command = new SetIOCBOutputConfig(data);
                    break;
                case CommandTypes.GetDeviceConfig:
                    command = new GetDeviceConfig(data);
                    break;
                case CommandTypes.SetSchedule:
                    command = new SetSchedule(data);
                    break;

                case CommandTypes.TransactionPackage:
                    command = new TransactionPackage(data);
                    break;
                case CommandTypes.SetCredential:
                    command = new SetCredentials(data);
                    break;
                case CommandTypes.GetTransaction:
                    command = new GetTransaction(data);
                    break;
                case CommandTypes.SetNetworkConfig:
                    command = new SetNetworkConfig(data);
                    break;
                case CommandTypes.GetNetworkConfig:
                    command = new GetNetworkConfig(data);
                    break;
                case CommandTypes.SetDeviceKey:
                    command = new SetDeviceKey(data);
                    break;

                case CommandTypes.GetDeviceKey:
                    command = new GetDeviceKey(data);
                    break;

                case CommandTypes.SetRTC:
                    command = new SetRTC(data);
                    break;

                case CommandTypes.GetRTC:
                    command = new GetRTC(data);
                    break;

                case CommandTypes.Status:
                    command = new Status(data);
                    break;

                case CommandTypes.DoorStatus:
                    command = new DoorStatus(data);
                    break;

                case CommandTypes.Heartbeat:
                    command = new Heartbeat(data);
                    break;

                case CommandTypes.SetHoliday:
                    command = new SetHoliday(data);
                    break;

                case CommandTypes.DoorOpenClose:
                    command = new DoorControl(data);
                    break;

                case CommandTypes.Disconnect:
                    command = new Disconnect(data);
                    break;

                case CommandTypes.FormatTxn:
                    command = new FormatTxn(data);
                    break;

				// These types are recognised but produce no object, so the method returns null for
				// them.
				case CommandTypes.ExtendedStatus:
                case CommandTypes.ScheduleCardData:
                case CommandTypes.HostLookup:
                case CommandTypes.SetScheduleDoorMode:
                case CommandTypes.SetServerConfig:
                case CommandTypes.SetParamters:
                case CommandTypes.SetNtpConfig:
                case CommandTypes.GetScheduleDoorMode:
                case CommandTypes.GetServerConfig:
                case CommandTypes.GetParamters:
                case CommandTypes.GetNtpConfig:
                case CommandTypes.OutputPortAction:
                case CommandTypes.WebPageEnabled:
                case CommandTypes.GetTransactionFromSequence:
                case CommandTypes.FileUpload:
                    break;

                // Unknown values are written to the console in hex, and the method also returns
                // null.
                default:
                    var msg = string.Format("Unknown Command: 0x{0}", commandType.ToString("X"));
                    Console.WriteLine(msg);
                    break;
            }

			// The subclass constructor has already mapped the header; this maps it again, then
			// reads the footer.
			if (command != null)
			{
				command.MapToAttributs(structHeader);

				MessageFooterStruct structFooter = new MessageFooterStruct();
				int footerLength = Marshal.SizeOf(structFooter);

				byte[] footerBytes = new byte[0];

				if (data.Length < footerLength)
					return null;

				// The footer is always the last five bytes, whatever the payload length. The
				// checksum is stored but not compared here.
				footerBytes = data.Skip(data.Length - footerLength).ToArray();

				myCommand = structFooter;
				Deserialize(ref footerBytes, footerBytes.Length, structFooter.GetType(), ref myCommand);
				structFooter = (MessageFooterStruct)myCommand;

				command.MapToAttributs(structFooter);
			}

			return command;
        }

        /// <summary>
        /// Copies the first structLen bytes of MyByteArray into unmanaged memory and marshals them
        /// into a new boxed instance of structType in DestObj. The array must hold at least
        /// structLen bytes.
        /// </summary>
        internal static void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref Object DestObj)
		{
			IntPtr VoidPtr = Marshal.AllocHGlobal(structLen);
			Marshal.Copy(MyByteArray, 0, VoidPtr, structLen);

			DestObj = Marshal.PtrToStructure(VoidPtr, structType);

			Marshal.FreeHGlobal(VoidPtr);
		}

		private void MapToAttributs(MessageHeaderStruct headerStruct)
		{
			SOP = headerStruct.SOP;
			DataType = (DataTypes)headerStruct.DataType;
			CommandType = (CommandTypes)(UInt16)BitConverter.ToInt16(BitConverter.GetBytes(headerStruct.CommandType).Reverse().ToArray(), 0);
			TotalLength = headerStruct.TotalLength;
			DeviceType = (DeviceTypes)headerStruct.DeviceType;
			CommandVersion = headerStruct.CommandVersion;
			CommandSubVersion = headerStruct.CommandSubVersion;
			SequenceID = headerStruct.SequenceID;
			// PhysicalAddress takes the six MAC bytes; the four IP bytes produce an IPv4 address.
			MAC = new PhysicalAddress(headerStruct.MAC);
			IP = new IPAddress(headerStruct.IP);
			ControllerAddress = headerStruct.ControllerAddress;
		}

		private void MapToAttributs(MessageFooterStruct footerStruct)
		{
			CheckSum = footerStruct.CheckSum;
			EOP = footerStruct.EOP;
		}
		
		private byte[] SerializeHeader(int AttributteLength)
        {
            #region Footer
			MessageFooterStruct footerStruct = new MessageFooterStruct();
            var footerLength = Marshal.SizeOf(footerStruct);
			#endregion

			#region Header
            MessageHeaderStruct headerStruct = new MessageHeaderStruct();
            var structLength = Marshal.SizeOf(headerStruct);
            // The header, payload and footer sizes minus the three bytes of SOP and TotalLength.
            // An empty payload gives 24 + 0 + 5 - 3 = 26, and a 12-byte payload gives 38.
            // Convert.ToUInt16 throws OverflowException above 65535.
            this.TotalLength = Convert.ToUInt16((structLength + AttributteLength + footerLength) - 3);  //not including SOP, TotalLength

            headerStruct.SOP = this.SOP;
            headerStruct.TotalLength = this.TotalLength;
            headerStruct.DataType = (byte)this.DataType;
            // Swaps the two bytes of the command type, so on a little-endian host it is written
            // high byte first.
            headerStruct.CommandType = BitConverter.ToUInt16(BitConverter.GetBytes((ushort)this.CommandType).Reverse().ToArray(), 0);
            headerStruct.DeviceType = (byte)this.DeviceType;
            headerStruct.CommandVersion = this.CommandVersion;
            headerStruct.CommandSubVersion = this.CommandSubVersion;
            headerStruct.SequenceID = this.SequenceID;
            // The MAC and IP fields hold 6 and 4 bytes, so IP is expected to be an IPv4 address.
            headerStruct.MAC = this.MAC.GetAddressBytes();
            headerStruct.IP = this.IP.GetAddressBytes();
            headerStruct.ControllerAddress = this.ControllerAddress;

            return Serialize(headerStruct, structLength);
		}
        #endregion

        private byte[] SerializeFooter()
        {
			MessageFooterStruct footerStruct = new MessageFooterStruct();
			var footerLength = Marshal.SizeOf(footerStruct);

            // Uses the CheckSum that Serialize computed just before calling this.
            footerStruct.CheckSum = this.CheckSum;
            footerStruct.EOP = this.EOP;

			return Serialize(footerStruct, footerLength); ;
        }

        /// <summary>
        /// Walks every byte except the last five, adding each byte XORed with the byte before it (0
        /// for the first). For bytes 0xAA, 0x26: 0 ^ 170 = 170, then 170 ^ 38 = 140, sum 310.
        /// Arrays of five bytes or fewer give 0.
        /// </summary>
        private static int CalculateChecksum(byte[] data)
        {
            int sum1 = 0;
            int sum2 = 0;
            for (int y = 0; y < data.Length - 5; y++)
            {
                sum1 += sum2 ^ data[y];
                sum2 = data[y];
            }
            return sum1;
        }

		/// <summary>
		/// Subclasses override this; the base returns just the command type's name.
		/// </summary>
		public override string ToString()
		{
			return this.CommandType.ToString();
		}
    }
}
