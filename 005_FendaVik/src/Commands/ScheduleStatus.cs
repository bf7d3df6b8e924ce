/*
 * Represents the schedule status command, whose reply is a fixed block of 254 status bytes, each
 * read as one ScheduleState value. XDeserialize, reached through the byte-array constructor,
 * parses only replies and converts the bytes to the Status array. MapToStruct works in the other
 * direction, converting Status back to bytes only when DataType is Response. A request carries no
 * fields of its own.
 */
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class ScheduleStatus : CommandBase
    {
        /// <summary>
        /// A new instance is a request, so its MapToStruct output is the one-byte fallback rather
        /// than a serialized struct.
        /// </summary>
        public ScheduleStatus() : base(CommandTypes.ScheduleStatus)
        {
            DataType = DataTypes.Request;
        }

        public ScheduleStatus(byte[] data) : base(data)
        {
            // Parsing begins after HeaderSize bytes; if it fails, Status stays null.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets Status.
        /// </summary>
        public ScheduleState[] Status { get; set; }

        /// <summary>
        /// Status must be set before a reply is serialized, since Array.ConvertAll throws
        /// ArgumentNullException on a null array.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Response)
            {
                ScheduleStatusStructReply structObj = new ScheduleStatusStructReply()
                {
                    Status = (Array.ConvertAll(Status, (x) => (byte)x))
                };
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Every non-reply payload is a single byte left at its default value.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    ScheduleStatusStructReply structObj = new ScheduleStatusStructReply();
                    // The reply layout is 254 bytes. A shorter payload returns false, and bytes
                    // past the 254th are ignored.
                    int structSize = Marshal.SizeOf(structObj);
                    if (data.Length < structSize)
                    {
                        return false;
                    }
                    byte[] buffer = new byte[structSize];
                    for (int i = 0; i < structSize; i++)
                    {
                        buffer[i] = data[i];
                    }
                    object structObject = structObj;
                    // The boxed struct is filled through the ref argument and then cast back to
                    // read the status bytes.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (ScheduleStatusStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                Console.WriteLine(exp.ToString());
                return false;
            }
            return false;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleStatusStructReply
        {
            /// <summary>
            /// Status.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 254)]
            public byte[] Status;
        }
        private void MapToAttributs(ScheduleStatusStructReply scheduleStatusStructReply)
        {
            // Each byte becomes one ScheduleState, 254 entries in all, and bytes with no named
            // member keep their numeric value.
            Status = (Array.ConvertAll(scheduleStatusStructReply.Status, (x) => (ScheduleState)x));
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // Requests add nothing, so their text is empty. For a Response, a null Status prints
            // as an empty list, and otherwise the states are joined with commas by name or number.
            if (DataType == DataTypes.NotSupported)
            {
                stringBuilder.AppendLine($"\t {DataType}");
            }
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine($"\t Status: {(Status == null ? string.Empty : string.Join(", ", Status))}");
            }

            return stringBuilder.ToString();
        }
    }
}
