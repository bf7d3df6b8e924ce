/*
 * Command for switching one IOCB input port. It carries a 2-byte request (port number and action)
 * and a 1-byte success reply. The parameterless constructor sets DataType to Request, and
 * MapToStruct serializes only that case. The byte-array constructor passes data to the base, skips
 * HeaderSize bytes and has XDeserialize decode the rest: as a reply when DataType is Response, as
 * a request otherwise. The overloaded MapToAttributs copies either decoded shape into the
 * properties.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class IOCBInputControl : CommandBase
    {
        #region Init

        /// <summary>
        /// Creates command in request mode
        /// </summary>
        public IOCBInputControl()
            : base(CommandTypes.IOCBInputPortAction)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Creates command by deserializing the given data
        /// </summary>
        /// <param name="data">Byte array to deserialize the command from</param>
        public IOCBInputControl(byte[] data) : base(data)
        {
            // XDeserialize's result is ignored: on short or failing input the properties keep
            // their defaults (Number 0, IsSuccess false).
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }
        #endregion

        #region Properties
        /// <summary>
        /// Place in the table of input states
        /// </summary>
        public byte Number { get; set; }
        /// <summary>
        /// What to do: On or Off
        /// </summary>
        public IOCBInputActions Action { get; set; }

        /// <summary>
        /// Filled only from a Response. It is marshalled from one byte, where any nonzero value
        /// reads as true.
        /// </summary>
        public bool IsSuccess { get; set; }

        #endregion

        #region Serialization
        /// <summary>
        /// A request gives two bytes, PortID then Action's numeric value; for example, Number 3
        /// with an action of value 1 gives {0x03, 0x01}. Any other DataType yields an empty
        /// payload.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                InputControlStructRequest inputControlStructRequest = new InputControlStructRequest()
                {
                    PortID = Number,
                    Action = (byte)Action,
                };
                return Serialize(inputControlStructRequest, Marshal.SizeOf(inputControlStructRequest));
            }

            return new byte[0];
        }

        /// <summary>
        /// Picks the layout from DataType, copies just its size from the front of data and ignores
        /// the rest. Data shorter than 1 byte for a reply or 2 bytes for a request returns false;
        /// exceptions are printed and return false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    InputControlStructReply structureObject = new InputControlStructReply();
                    int size = Marshal.SizeOf(structureObject);
                    if (data.Length < size)
                        return false;
                    byte[] bytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        bytes[i] = data[i];

                    object obj = structureObject;
                    Deserialize(ref bytes, bytes.Length, structureObject.GetType(), ref obj);

                    structureObject = (InputControlStructReply)obj;
                    MapToAttributs(structureObject);
                    return true;
                }
                else
                {
                    InputControlStructRequest structureObject = new InputControlStructRequest();
                    int size = Marshal.SizeOf(structureObject);
                    if (data.Length < size)
                        return false;
                    byte[] bytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        bytes[i] = data[i];

                    object obj = structureObject;
                    Deserialize(ref bytes, bytes.Length, structureObject.GetType(), ref obj);

                    structureObject = (InputControlStructRequest)obj;
                    MapToAttributs(structureObject);
                    return true;
                }
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
                return false;
            }
        }
        private void MapToAttributs(InputControlStructReply inputControlStructReply)
        {
            IsSuccess = inputControlStructReply.IsSuccess;
        }
        private void MapToAttributs(InputControlStructRequest inputControlStructRequest)
        {
            Number = Convert.ToByte(inputControlStructRequest.PortID);
            Action = (IOCBInputActions) inputControlStructRequest.Action;
        }

        #endregion

        /// <summary>
        /// NotSupported shows only the type, Response shows IsSuccess, and any other type shows the
        /// port number and action.
        /// </summary>
        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            if (DataType == DataTypes.NotSupported)
                stringBuilder.AppendLine("\t " + DataType.ToString());
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine(string.Format("\t Is Success: {0}", IsSuccess));
            }
            else { 
                stringBuilder.AppendLine(string.Format("\t Input Number: {0}", Number));
                stringBuilder.AppendLine("\t Action: " + Action.ToString());
            }
                

            return stringBuilder.ToString();
        }
        #region Structs
        /// <summary>
        /// A single byte marshalled as a bool.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputControlStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }
        /// <summary>
        /// Field order is the wire order: port first, then action.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputControlStructRequest
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte PortID;

            [MarshalAs(UnmanagedType.U1)]
            public byte Action;
        }
        #endregion
    }
}
