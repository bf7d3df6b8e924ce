/*
 * Builds and reads the door open/close command. A request carries a 12-byte payload of four action
 * bytes followed by four 16-bit durations, produced by MapToStruct and framed by
 * CommandBase.Serialize. A response carries one success byte, parsed by XDeserialize after the
 * base constructor has decoded the header. Any other data type serializes to an empty payload, and
 * ToString chooses its text from DataType.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Entities;
using FendaVik.Enums;
using FendaVik.Utilities;

namespace FendaVik.Commands
{
	public class DoorControl : CommandBase
	{
		#region Configure For Request Command
		/// <summary>
		/// Pack = 1 keeps the fields adjacent, so the request is exactly 12 bytes; the UInt16
		/// durations are marshalled in the host's byte order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		struct DoorControlStructRequest
		{
			[MarshalAs(UnmanagedType.U1)]
			public byte Door1Action;

			[MarshalAs(UnmanagedType.U1)]
			public byte Door2Action;

			[MarshalAs(UnmanagedType.U1)]
			public byte Door3Action;

			[MarshalAs(UnmanagedType.U1)]
			public byte Door4Action;

			[MarshalAs(UnmanagedType.U2)]
			public UInt16 Door1Seconds;

			[MarshalAs(UnmanagedType.U2)]
			public UInt16 Door2Seconds;

			[MarshalAs(UnmanagedType.U2)]
			public UInt16 Door3Seconds;

			[MarshalAs(UnmanagedType.U2)]
			public UInt16 Door4Seconds;
		}
		#endregion

		#region Configure For Reply Command
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		struct DoorControlStructReply
		{
			/// <summary>
			/// Marshalled as a single byte, where any nonzero value reads as true.
			/// </summary>
			[MarshalAs(UnmanagedType.U1)]
			public bool IsSuccess;

		}
		#endregion

		/// <summary>
		/// New commands default to Request so that MapToStruct emits the door payload.
		/// </summary>
		public DoorControl() : base(CommandTypes.DoorOpenClose)
		{
			DataType = DataTypes.Request;
		}
		/// <summary>
		/// base(data) has already parsed the header, including DataType, so XDeserialize acts on
		/// the received type. The payload starts after the 24-byte header.
		/// </summary>
		public DoorControl(byte[] data): base(data)
        {
            #region Map Data to Attributes

            XDeserialize(data.Skip(HeaderSize).ToArray());
            #endregion
        }
		public DoorActions Door1Action { get; set; }
		public DoorActions Door2Action { get; set; }
		public DoorActions Door3Action { get; set; }
		public DoorActions Door4Action { get; set; }
		public UInt16 Door1Seconds { get; set; }
		public UInt16 Door2Seconds { get; set; }
		public UInt16 Door3Seconds { get; set; }
		public UInt16 Door4Seconds { get; set; }
		public bool IsSuccess { get; set; }

		#region Methods
		protected override byte[] MapToStruct()
		{
			// Only requests carry door fields. Any other type yields an empty payload, giving a
			// TotalLength of 26 (24 + 0 + 5 - 3).
			if (DataType == DataTypes.Request)
			{
				#region Sserialize to bytes

				DoorControlStructRequest doorControlStruct = new DoorControlStructRequest();

				doorControlStruct.Door1Action = (byte)this.Door1Action;
				doorControlStruct.Door2Action = (byte)this.Door2Action;
				doorControlStruct.Door3Action = (byte)this.Door3Action;
				doorControlStruct.Door4Action = (byte)this.Door4Action;

				doorControlStruct.Door1Seconds = Door1Seconds;
				doorControlStruct.Door2Seconds = Door2Seconds;
				doorControlStruct.Door3Seconds = Door3Seconds;
				doorControlStruct.Door4Seconds = Door4Seconds;

				return Serialize(doorControlStruct, Marshal.SizeOf(doorControlStruct));
				#endregion
			}
			return new byte[0];
		}

		/// <summary>
		/// Sets IsSuccess only for a response with at least one payload byte. It returns false for
		/// other data types, for shorter data, and on any exception, which is printed to the
		/// console; the constructor ignores the result.
		/// </summary>
		private bool XDeserialize(byte[] data)
		{
			try
			{
				if (DataType == DataTypes.Response)
				{
					#region Deserialize from bytes

					var structStruct = new DoorControlStructReply();
					var structLen = Marshal.SizeOf(structStruct);

					if (data.Length < structLen)
						return false;

					byte[] structBytes = new byte[structLen];
					object deviceConfig = structStruct;

					// Copies only the reply byte; the footer bytes that follow in data are not
					// read.
					for (int i = 0; i < structLen; i++)
					    structBytes[i] = data[i];

					Deserialize(ref structBytes, structBytes.Length, structStruct.GetType(), ref deviceConfig);
					structStruct = (DoorControlStructReply)deviceConfig;

					MapToAttributs(structStruct);

					return true;

					#endregion
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.ToString());
				return false;
			}
			return false;
		}

		private void MapToAttributs(DoorControlStructReply doorControlStructReply)
		{
			IsSuccess = doorControlStructReply.IsSuccess;
		}
		#endregion

		/// <summary>
		/// NotSupported prints just the type name, Response prints IsSuccess, and any other type
		/// prints the four door actions with their seconds.
		/// </summary>
		public override string ToString()
		{
			var strBuPanelTest = new StringBuilder();

			if (this.DataType == DataTypes.NotSupported)
            {
                strBuPanelTest.AppendLine(string.Format("\t {0}", DataType.ToString()));
            }
            else if (this.DataType == DataTypes.Response)
            {
				strBuPanelTest.AppendLine(string.Format("\t {0}: {1}", "IsSuccess", IsSuccess));

            }
            else
            {
                strBuPanelTest.AppendLine(string.Format("\t {0}: {1} {2} Seconds", "Door 1 Action", Door1Action.ToString(), Door1Seconds));
                strBuPanelTest.AppendLine(string.Format("\t {0}: {1} {2} Seconds", "Door 2 Action", Door2Action.ToString(), Door2Seconds));
                strBuPanelTest.AppendLine(string.Format("\t {0}: {1} {2} Seconds", "Door 3 Action", Door3Action.ToString(), Door3Seconds));
                strBuPanelTest.AppendLine(string.Format("\t {0}: {1} {2} Seconds", "Door 4 Action", Door4Action.ToString(), Door4Seconds));
			}

			return strBuPanelTest.ToString();
		}
	}
}
