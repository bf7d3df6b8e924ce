/*
 * Sends and reads a manual control command for one numbered schedule. A new instance is a request,
 * and MapToStruct packs ScheduleNumber and then the Control value into two bytes; other data types
 * produce an empty payload. For a received frame, the bytes after HeaderSize are decoded only as a
 * one-byte reply whose flag sets IsSuccess. A received request is therefore not decoded, and its
 * schedule number and control stay at their defaults even though ToString prints them.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// Control Schedule
    /// </summary>
    public class ScheduleControl : CommandBase
    {
        public ScheduleControl() : base(CommandTypes.ScheduleControl)
        {
            DataType = DataTypes.Request;
        }

        public ScheduleControl(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// One byte on the wire, so schedule numbers range from 0 to 255.
        /// </summary>
        public byte ScheduleNumber { get; set; }

        /// <summary>
        /// Sent as its byte value in the second payload byte.
        /// </summary>
        public ScheduleControls Control { get; set; }

        public bool IsSuccess { get; set; }

        /// <summary>
        /// Map all of the attributes into a ScheduleControlStructRequest struct
        /// </summary>
        /// <returns></returns>
        protected override byte[] MapToStruct()
        {
            // Only requests carry the two-byte block; responses and unsupported types serialize to
            // an empty array.
            if (DataType == DataTypes.Request)
            {
                // The struct's field order, schedule first and control second, fixes the byte
                // order of the payload regardless of the order of this initializer.
                ScheduleControlStructRequest scheduleControlStructRequest = new ScheduleControlStructRequest
                {
                    ScheduleNumber = ScheduleNumber,
                    ManualControl = (byte) Control,
                };

                return Serialize(scheduleControlStructRequest, Marshal.SizeOf(scheduleControlStructRequest));
            }

            return new byte[0];
        }

        /// <summary>
        /// Maps a byte array received from Controller into the attributes.
        /// </summary>
        /// <returns>True if the data was mapped</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // Non-response types fall through to return false and leave every property at its
                // default.
                if (DataType == DataTypes.Response)
                {
                    ScheduleControlStructReply scheduleControlStructReply = new ScheduleControlStructReply();
                    var dataLength = Marshal.SizeOf(scheduleControlStructReply);
                    // The reply is 1 byte, so only an empty payload fails this check.
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = scheduleControlStructReply;
                    Deserialize(ref newByteArray, newByteArray.Length, scheduleControlStructReply.GetType(), ref tempStr);
                    scheduleControlStructReply = (ScheduleControlStructReply)tempStr;

                    MapToAttributs(scheduleControlStructReply);

                    return true;
                }
            }
            catch (Exception e)
            {
                // A marshalling exception is written to the console and reported as false.
                Console.WriteLine(e.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(ScheduleControlStructReply scheduleControlStructReply)
        {
            IsSuccess = scheduleControlStructReply.IsSuccess;
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            // NotSupported prints its name, Response prints the flag, and every other type prints
            // the request fields.
            if (DataType == DataTypes.NotSupported)
            {
                exportString.AppendLine("\t " + DataType.ToString());
            }
            else if (DataType == DataTypes.Response)
            {
                exportString.AppendLine($"\t IsSuccess: {IsSuccess}");
            }
            else
            {
                exportString.AppendLine($"\t Schedule Number: {ScheduleNumber}");
                exportString.AppendLine("\t Control: " + Control.ToString());
            }

            return exportString.ToString();
        }

        /// <summary>
        /// One byte marshalled as a U1 boolean, where any nonzero value reads as true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleControlStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }

        /// <summary>
        /// Packed to 2 bytes: the schedule number at byte 0 and the control value at byte 1.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleControlStructRequest
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte ScheduleNumber;

            [MarshalAs(UnmanagedType.U1)]
            public byte ManualControl;
        }
    }
}
