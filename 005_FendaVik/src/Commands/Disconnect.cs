/*
 * Wraps a received disconnect frame: the base class takes the raw bytes, no payload is decoded or
 * sent, and ToString gives only the command type name.
 */
using System.Linq;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class Disconnect : CommandBase
    {
        public Disconnect(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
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
