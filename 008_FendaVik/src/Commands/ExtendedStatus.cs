/*
 * Describes the 550-byte extended status reply and decodes it from a byte array. The byte
 * constructor starts from the fixed values of CommandBase(CommandTypes) instead of parsing a
 * received header. XDeserialize then marshals the first 550 bytes of the given array into
 * StatusStruct.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Entities;
using FendaVik.Enums;
using FendaVik.Utilities;

namespace FendaVik.Commands
{
	public class ExtendedStatus : CommandBase
	{
		#region Configure For Reply Command

		/// <summary>
		/// Pack = 1 removes padding, so the layout sums to 550 bytes: 80 bytes of name and version
		/// arrays, twelve UInt32 fields (48), DeviceMode 16, IOStatus 8, then arrays of 10, 116, 64
		/// and 208. Integers are marshalled in the host's byte order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		struct StatusStruct
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[] DeviceName;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] FirmwareVersion;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] BootLoaderVersion;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
			public byte[] HardwareVersion;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public byte[] VersionNumber;

			[MarshalAs(UnmanagedType.U4)]
			public UInt32 REFCode;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 DeviceDateTime;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 DeviceUpTime;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 LoadPosition;

			[MarshalAs(UnmanagedType.U4)]
			public UInt32 PendingTransactionCount1;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 PendingTransactionCount2;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 PendingTransactionCount3;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 TotalUsers;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 MasterUserCount1;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 MasterUserCount2;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 MasterUserCount3;
			[MarshalAs(UnmanagedType.U4)]
			public UInt32 MasterUserCount4;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] DeviceMode;

			[MarshalAs(UnmanagedType.U8)]
			public UInt64 IOStatus;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public byte[] CmdVersionTypes;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 116)]
			public byte[] DeviceNetworkStatus;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[] DeviceEthernetDataRx;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 208)]
			public byte[] DeviceCounterValues;
		}

		#endregion
		#region Constructors
		public ExtendedStatus(): base(CommandTypes.ExtendedStatus)
		{
		}
		/// <summary>
		/// The header is not parsed here: CommandType is set to ExtendedStatus, and data is read
		/// from its first byte.
		/// </summary>
		public ExtendedStatus(byte[] data): base(CommandTypes.ExtendedStatus)
		{
			#region Map Data to Attributes

			XDeserialize(data);
			#endregion
		}
		#endregion

		#region Methods
		protected override byte[] MapToStruct()
		{
			return null;
		}

		/// <summary>
		/// Returns false if data holds fewer than 550 bytes or if marshalling throws, printing the
		/// exception to the console. Bytes beyond the first 550 are ignored.
		/// </summary>
		private bool XDeserialize(byte[] data)
		{
			try
			{
				var structStruct = new StatusStruct();
				int structLen = Marshal.SizeOf(structStruct);

				if (data.Length < structLen)
					return false;

				byte[] structBytes = new byte[structLen];
				object deviceConfig = structStruct;

				for (int i = 0; i < structLen; i++)
					structBytes[i] = data[i];

				Deserialize(ref structBytes, structBytes.Length, structStruct.GetType(), ref deviceConfig);
				structStruct = (StatusStruct)deviceConfig;

				MapToAttributs(structStruct);
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.ToString());
				return false;
			}
			return true;
		}

		private void MapToAttributs(StatusStruct statusStruct)
		{
		}
		#endregion


		public override string ToString()
		{
			var strBuPanelTest = new StringBuilder();

			return strBuPanelTest.ToString() ;
		}

	}
}
