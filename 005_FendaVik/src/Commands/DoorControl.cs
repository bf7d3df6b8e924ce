/*
 * Sends and reads the command that sets an action on up to four doors. A new instance is a
 * request: callers set an action and a seconds value for each door, and MapToStruct packs them
 * into a 12-byte block, with the four actions first and the four durations after. A received frame
 * goes to the base class. The bytes past HeaderSize are then read either as a one-byte success
 * reply or, for every other data type, as the same 12-byte request layout, so a received request
 * can be displayed. ToString prints whichever group of properties matches DataType.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// DoorControl
    /// </summary>
    public class DoorControl : CommandBase
    {
        public DoorControl() : base(CommandTypes.DoorOpenClose)
        {
            DataType = DataTypes.Request;
        }

        public DoorControl(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Each action travels as one byte, in door order 1 to 4.
        /// </summary>
        public DoorActions Door1Action { get; set; }

        public DoorActions Door2Action { get; set; }

        public DoorActions Door3Action { get; set; }

        public DoorActions Door4Action { get; set; }

        /// <summary>
        /// Each duration travels as a two-byte unsigned value, so it ranges from 0 to 65535
        /// seconds.
        /// </summary>
        public UInt16 Door1Seconds { get; set; }

        public UInt16 Door2Seconds { get; set; }

        public UInt16 Door3Seconds { get; set; }

        public UInt16 Door4Seconds { get; set; }

        public bool IsSuccess { get; set; }

        /// <summary>
        /// Map all of the attributes into a DoorControlStructRequest struct
        /// </summary>
        /// <returns></returns>
        protected override byte[] MapToStruct()
        {
            // Only requests have a payload; a response or not-supported instance serializes to an
            // empty array.
            if (DataType == DataTypes.Request)
            {
                // The struct's field order, not the order of this initializer, decides the byte
                // positions in the serialized block.
                DoorControlStructRequest doorControlStructRequest = new DoorControlStructRequest
                {
                    Door1Action = (byte)Door1Action,
                    Door2Action = (byte)Door2Action,
                    Door3Action = (byte)Door3Action,
                    Door4Action = (byte)Door4Action,
                    Door1Seconds = Door1Seconds,
                    Door2Seconds = Door2Seconds,
                    Door3Seconds = Door3Seconds,
                    Door4Seconds = Door4Seconds,
                };

                return Serialize(doorControlStructRequest, Marshal.SizeOf(doorControlStructRequest));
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
                // A response is a single byte, read as the success flag.
                if (DataType == DataTypes.Response)
                {
                    DoorControlStructReply doorControlStructReply = new DoorControlStructReply();
                    var dataLength = Marshal.SizeOf(doorControlStructReply);
                    // A payload shorter than the struct returns false without mapping, and the
                    // properties keep their defaults because the constructor ignores the result.
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    // Exactly the struct size is copied; for a request, a 14-byte payload keeps
                    // bytes 0 to 11 and drops the last two.
                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = doorControlStructReply;
                    Deserialize(ref newByteArray, newByteArray.Length, doorControlStructReply.GetType(), ref tempStr);
                    doorControlStructReply = (DoorControlStructReply)tempStr;

                    MapToAttributs(doorControlStructReply);

                    return true;
                }
                else
                {
                    // Every non-response type, not only Request, is decoded with the 12-byte
                    // request layout.
                    DoorControlStructRequest doorControlStructRequest = new DoorControlStructRequest();
                    var dataLength = Marshal.SizeOf(doorControlStructRequest);
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = doorControlStructRequest;
                    Deserialize(ref newByteArray, newByteArray.Length, doorControlStructRequest.GetType(), ref tempStr);
                    doorControlStructRequest = (DoorControlStructRequest)tempStr;
                    MapToAttributs(doorControlStructRequest);
                    return true;
                }
            }
            catch (Exception e)
            {
                // Any exception from marshalling is written to the console and turned into false,
                // so it does not escape the constructor.
                Console.WriteLine(e.ToString());
                return false;
            }
        }

        private void MapToAttributs(DoorControlStructReply doorControlStructReply)
        {
            IsSuccess = doorControlStructReply.IsSuccess;
        }

        private void MapToAttributs(DoorControlStructRequest doorControlStructRequest)
        {
            // A byte with no matching DoorActions member still casts, and ToString then shows its
            // number instead of a name.
            Door1Action = (DoorActions)doorControlStructRequest.Door1Action;
            Door2Action = (DoorActions)doorControlStructRequest.Door2Action;
            Door3Action = (DoorActions)doorControlStructRequest.Door3Action;
            Door4Action = (DoorActions)doorControlStructRequest.Door4Action;

            Door1Seconds = doorControlStructRequest.Door1Seconds;
            Door2Seconds = doorControlStructRequest.Door2Seconds;
            Door3Seconds = doorControlStructRequest.Door3Seconds;
            Door4Seconds = doorControlStructRequest.Door4Seconds;
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            if (DataType == DataTypes.NotSupported)
            {
                exportString.AppendLine($"\t {DataType.ToString()}");
            }
            else if (DataType == DataTypes.Response)
            {
                exportString.AppendLine($"\t {"IsSuccess"}: {IsSuccess}");
            }
            else
            {
                // Each line pairs a door's action with its duration; for example, a door 1
                // duration of 5 prints as "5 Seconds" after the action name.
                exportString.AppendLine($"\t {"Door 1 Action"}: {Door1Action.ToString()} {Door1Seconds} Seconds");
                exportString.AppendLine($"\t {"Door 2 Action"}: {Door2Action.ToString()} {Door2Seconds} Seconds");
                exportString.AppendLine($"\t {"Door 3 Action"}: {Door3Action.ToString()} {Door3Seconds} Seconds");
                exportString.AppendLine($"\t {"Door 4 Action"}: {Door4Action.ToString()} {Door4Seconds} Seconds");
            }

            return exportString.ToString();
        }

        /// <summary>
        /// One byte, marshalled as a U1 boolean, so any nonzero value reads as true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DoorControlStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }

        /// <summary>
        /// Packed layout: bytes 0 to 3 hold the four actions and bytes 4 to 11 hold the four
        /// durations at two bytes each, so Marshal.SizeOf returns 12.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct DoorControlStructRequest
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
    }
}
