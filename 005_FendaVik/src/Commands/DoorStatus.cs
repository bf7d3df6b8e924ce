/*
 * Represents the door status query. A request goes out as a single zero byte, and a response
 * reports lock and feedback flags for doors 1 to 4 plus a DoorState for doors 1 to 8. Incoming
 * packets pass through the byte-array constructor, which decodes the payload after the header only
 * when the header marks it as a response. MapToStruct and MapToAttributs mirror each other over
 * the same 9-byte layout, so a change to a bit in the status byte must be made in both.
 */
using System;
using System.Text;
using System.Linq;
using System.Runtime.InteropServices;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// This command is used for checking the door status
    /// </summary>
    public class DoorStatus : CommandBase
    {
        /// <summary>
        /// Unlock flags for doors 1 to 4 come from the low four bits of the status byte, 0x01
        /// through 0x08.
        /// </summary>
        public bool Door1Unlocked { get; private set; }
        public bool Door2Unlocked { get; private set; }
        public bool Door3Unlocked { get; private set; }
        public bool Door4Unlocked { get; private set; }
        /// <summary>
        /// Feedback flags for doors 1 to 4 come from the high four bits of the status byte, 0x10
        /// through 0x80.
        /// </summary>
        public bool Door1FB { get; private set; }
        public bool Door2FB { get; private set; }
        public bool Door3FB { get; private set; }
        public bool Door4FB { get; private set; }

        /// <summary>
        /// Each state is one byte cast straight to DoorState, so a value with no named enum member
        /// is kept as its number.
        /// </summary>
        public DoorState Door1Status { get; private set; }
        public DoorState Door2Status { get; private set; }
        public DoorState Door3Status { get; private set; }
        public DoorState Door4Status { get; private set; }
        public DoorState Door5Status { get; private set; }
        public DoorState Door6Status { get; private set; }
        public DoorState Door7Status { get; private set; }
        public DoorState Door8Status { get; private set; }
        public DoorStatus()
            : base(CommandTypes.DoorStatus)
        {
            
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// The properties stay at their defaults if the packet is not a response or its payload is
        /// shorter than 9 bytes.
        /// </summary>
        public DoorStatus(byte[] data): base(data)
        {
            XDeserialize(data.Skip(this.HeaderSize).ToArray());
        }

      

        /// <summary>
        /// Wire layout, 9 bytes with Pack = 1: one status bitmask byte followed by one state byte
        /// per door, in door order.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct StatusStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door1Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door2Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door3Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door4Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door5Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door6Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door7Status;
            [MarshalAs(UnmanagedType.U1)]
            public byte Door8Status;
        }

        

         protected override byte[] MapToStruct()
         {
            // A request carries no door data, only one zero byte.
            if(this.DataType == DataTypes.Request)
                return new byte[1];

            StatusStruct doorStatus = new StatusStruct()
            {
                Door1Status = (byte)this.Door1Status,
                Door2Status = (byte)this.Door2Status,
                Door3Status = (byte)this.Door3Status,
                Door4Status = (byte)this.Door4Status,
                Door5Status = (byte)this.Door5Status,
                Door6Status = (byte)this.Door6Status,
                Door7Status = (byte)this.Door7Status,
                Door8Status = (byte)this.Door8Status,
            };
            // Flags are OR-ed into the bitmask. For example, Door1Unlocked, Door3Unlocked and
            // Door1FB give 0x01 | 0x04 | 0x10 = 0x15.
            if (this.Door1Unlocked) doorStatus.status |= 0x01;
            if (this.Door2Unlocked) doorStatus.status |= 0x02;
            if (this.Door3Unlocked) doorStatus.status |= 0x04;
            if (this.Door4Unlocked) doorStatus.status |= 0x08;
            if (this.Door1FB) doorStatus.status |= 0x10;
            if (this.Door2FB) doorStatus.status |= 0x20;
            if (this.Door3FB) doorStatus.status |= 0x40;
            if (this.Door4FB) doorStatus.status |= 0x80;

            return Serialize(doorStatus, Marshal.SizeOf(doorStatus));
        }
       


        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Only responses use the status layout, so any other type returns false without
                // touching the properties.
                if (this.DataType != DataTypes.Response)
                    return false;
                StatusStruct doorStatus = new StatusStruct();
                int structLength = Marshal.SizeOf(doorStatus);
                if (data.Length < structLength)
                    return false;

                // Copying exactly structLength bytes keeps any trailing payload beyond the 9-byte
                // layout out of the decode.
                byte[] packet = new byte[structLength];
                for (int item = 0; item < structLength; item++)
                    packet[item] = data[item];

                // The struct is boxed so Deserialize can return the filled instance through its
                // ref object parameter, and the next line unboxes it.
                object boxedStruct = doorStatus;
                CommandBase.Deserialize(ref packet, packet.Length, doorStatus.GetType(), ref boxedStruct);
                doorStatus = (StatusStruct)boxedStruct;
                MapToAttributs(doorStatus);
            }
            catch(Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
            
        }

        private void MapToAttributs(StatusStruct statusStruct)
        {
            
            // Each flag is the masked value converted to bool, so any nonzero result counts as
            // set. A status of 0x15 makes Door1Unlocked, Door3Unlocked and Door1FB true and the
            // other five flags false.
            this.Door1Unlocked = Convert.ToBoolean(statusStruct.status & 0x01);
            this.Door2Unlocked = Convert.ToBoolean(statusStruct.status & 0x02);
            this.Door3Unlocked = Convert.ToBoolean(statusStruct.status & 0x04);
            this.Door4Unlocked = Convert.ToBoolean(statusStruct.status & 0x08);
            this.Door1FB = Convert.ToBoolean(statusStruct.status & 0x10);
            this.Door2FB = Convert.ToBoolean(statusStruct.status & 0x20);
            this.Door3FB = Convert.ToBoolean(statusStruct.status & 0x40);
            this.Door4FB = Convert.ToBoolean(statusStruct.status & 0x80);

            this.Door1Status = (DoorState)statusStruct.Door1Status;
            this.Door2Status = (DoorState)statusStruct.Door2Status;
            this.Door3Status = (DoorState)statusStruct.Door3Status;
            this.Door4Status = (DoorState)statusStruct.Door4Status;
            this.Door5Status = (DoorState)statusStruct.Door5Status;
            this.Door6Status = (DoorState)statusStruct.Door6Status;
            this.Door7Status = (DoorState)statusStruct.Door7Status;
            this.Door8Status = (DoorState)statusStruct.Door8Status;
        }

       

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            // A response prints only the eight DoorState values and leaves the lock and feedback
            // flags out of the text. Every other type prints just its data type.
            if (this.DataType == DataTypes.Response)
            {
            
                stringBuilder.AppendLine(string.Format("\t Door 1 Status: {0}",this.Door1Status));
                stringBuilder.AppendLine(string.Format("\t Door 2 Status: {0}",this.Door2Status));
                stringBuilder.AppendLine(string.Format("\t Door 3 Status: {0}",this.Door3Status));
                stringBuilder.AppendLine(string.Format("\t Door 4 Status: {0}",this.Door4Status));
                stringBuilder.AppendLine(string.Format("\t Door 5 Status: {0}",this.Door5Status));
                stringBuilder.AppendLine(string.Format("\t Door 6 Status: {0}",this.Door6Status));
                stringBuilder.AppendLine(string.Format("\t Door 7 Status: {0}",this.Door7Status));
                stringBuilder.AppendLine(string.Format("\t Door 8 Status: {0}",this.Door8Status));
            }
            else
                stringBuilder.AppendLine("\t DataType: " + this.DataType.ToString());

            return stringBuilder.ToString();
        }
    }
}
