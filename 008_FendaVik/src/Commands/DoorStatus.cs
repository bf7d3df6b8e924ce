/*
 * Models the door-status command. The parameterless constructor builds a Request whose payload is
 * one zero byte. The byte-array constructor strips the header and decodes a single status byte
 * into eight flags. XDeserialize copies that byte into StatusStruct through the base Deserialize.
 * MapToAttributs then splits the byte bit by bit: the low four bits set the unlocked flags and the
 * high four bits set the FB flags. The flag setters are private, so only decoding changes them.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Request Door Status Command
    /// </summary>
    public class DoorStatus : CommandBase
    {
        /// <summary>
        /// Request Door Status Command
        /// </summary>
        public DoorStatus() : base(CommandTypes.DoorStatusRequest)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Request Door Status Command
        /// </summary>
        /// <param name="data"></param>
        public DoorStatus(byte[] data) : base(data)
        {
            // Skips HeaderSize bytes so XDeserialize sees only the payload. Its bool result is
            // discarded, so an empty or failed payload leaves all eight flags false.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Door 1 force unlocked 
        /// </summary>
        public bool Door1Unlocked { get; private set; }

        /// <summary>
        /// Door 2 force unlocked
        /// </summary>
        public bool Door2Unlocked { get; private set; }

        /// <summary>
        /// Door 3 force unlocked
        /// </summary>
        public bool Door3Unlocked { get; private set; }

        /// <summary>
        /// Door 4 force unlocked
        /// </summary>
        public bool Door4Unlocked { get; private set; }

        /// <summary>
        /// Door 1 FB
        /// </summary>
        public bool Door1FB { get; private set; }

        /// <summary>
        /// Door 2 FB
        /// </summary>
        public bool Door2FB { get; private set; }

        /// <summary>
        /// Door 3 FB
        /// </summary>
        public bool Door3FB { get; private set; }

        /// <summary>
        /// Door 4 FB
        /// </summary>
        public bool Door4FB { get; private set; }

        /// <inheritdoc />
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // A request carries exactly one zero byte as its payload.
                return new byte[1];
            }
            else
            {
                // Any non-request type serializes a freshly constructed StatusStruct, so the byte
                // produced is 0 and does not reflect the current flag properties.
                StatusStruct statusStruct = new StatusStruct();
                return Serialize(statusStruct, Marshal.SizeOf(statusStruct));
            }
        }

        /// <summary>
        /// Pack = 1 with a single U1 field makes Marshal.SizeOf return 1, which is the smallest
        /// payload XDeserialize accepts.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct StatusStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte status;
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                StatusStruct statusStruct = new StatusStruct();
                int headerLength = Marshal.SizeOf(statusStruct);

                // An empty payload returns false before Deserialize is called, and no flag is
                // touched.
                if (data.Length < headerLength)
                {
                    return false;
                }

                // Only the first byte is copied, so any trailing payload bytes are ignored.
                byte[] retArray = new byte[headerLength];

                for (int i = 0; i < headerLength; i++)
                {
                    retArray[i] = data[i];
                }

                // The struct is boxed so Deserialize can replace it through the ref object
                // argument. It is unboxed again right after the call.
                object obj = statusStruct;
                Deserialize(ref retArray, retArray.Length, statusStruct.GetType(), ref obj);

                statusStruct = (StatusStruct)obj;

                MapToAttributs(statusStruct);
            }
            catch (Exception exception)
            {
                // Exceptions are written to the console and reported as false, never rethrown.
                System.Console.WriteLine(exception.ToString());
                return false;
            }

            return true;
        }

        private void MapToAttributs(StatusStruct statusStruct)
        {
            // Each mask picks one bit, and any nonzero result becomes true. For example, status
            // 0x93 (1001 0011) sets Door1Unlocked, Door2Unlocked, Door1FB and Door4FB, and leaves
            // the other four flags false.
            Door1Unlocked = Convert.ToBoolean(statusStruct.status & 0x01);
            Door2Unlocked = Convert.ToBoolean(statusStruct.status & 0x02);
            Door3Unlocked = Convert.ToBoolean(statusStruct.status & 0x04);
            Door4Unlocked = Convert.ToBoolean(statusStruct.status & 0x08);
            Door1FB = Convert.ToBoolean(statusStruct.status & 0x10);
            Door2FB = Convert.ToBoolean(statusStruct.status & 0x20);
            Door3FB = Convert.ToBoolean(statusStruct.status & 0x40);
            Door4FB = Convert.ToBoolean(statusStruct.status & 0x80);
        }

        /// <summary>
        /// Prints one tab-indented line for each of the four unlocked flags only.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine($"\t Door 1 unlocked: {Door1Unlocked}");
            sb.AppendLine($"\t Door 2 unlocked: {Door2Unlocked}");
            sb.AppendLine($"\t Door 3 unlocked: {Door3Unlocked}");
            sb.AppendLine($"\t Door 4 unlocked: {Door4Unlocked}");

            return sb.ToString();
        }
    }
}
