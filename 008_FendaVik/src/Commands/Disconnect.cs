/*
 * Disconnect command with no payload: built from bytes it parses only the shared header, and it
 * serializes to a header and footer alone.
 */
using System.Linq;
using FendaVik.Entities;
using FendaVik.Enums;
using FendaVik.Utilities;

namespace FendaVik.Commands
{
	public class Disconnect : CommandBase
	{
		public Disconnect(byte[] data): base(data)
        {
            #region Map Data to Attributes

            XDeserialize(data.Skip(HeaderSize).ToArray());
            #endregion
        }

		protected override byte[] MapToStruct()
		{
			return new byte[0];
		}

		private bool XDeserialize(byte[] data)
		{
			return true;
		}

		public override string ToString()
		{
			return CommandType.ToString();
		}
	}
}
