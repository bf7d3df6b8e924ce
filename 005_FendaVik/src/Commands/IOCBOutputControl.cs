/*
 * Encodes and decodes the IOCB output port action. The request is two bytes, a port number and an
 * action code, and the reply is one byte carrying a success flag. MapToStruct serializes the
 * request from Number and Action when DataType is Request. The byte-array constructor drops the
 * header, and XDeserialize reads either layout depending on DataType. The matching MapToAttributs
 * overload then copies the fields into the properties, so a captured request can be rebuilt as
 * well as a reply.
 */
namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using System.Runtime.InteropServices;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class IOCBOutputControl : CommandBase
    {
        /// <summary>
        /// Uses the IOCB output port action command type, and sets DataType to Request so that the
        /// request layout is serialized.
        /// </summary>
        public IOCBOutputControl() : base(CommandTypes.IOCBOutputPortAction)
        {
            DataType = DataTypes.Request;
        }

        public IOCBOutputControl(byte[] data) : base(data)
        {
            // Payload parsing starts after HeaderSize bytes; a false result from XDeserialize is
            // not acted on.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets Number.
        /// </summary>
        public byte Number { get; set; }

        /// <summary>
        /// Gets or sets Action.
        /// </summary>
        public IOCBOutputActions Action { get; set; }

        // <summary>
        /// Gets or sets a value indicating whether IsSuccess.
        /// </summary>
        public bool IsSuccess { get; set; }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // Number is written to PortID unchanged, with no offset added.
                OutputControlStructRequest structObj = new OutputControlStructRequest()
                {
                    PortID = Number,
                    Action = (byte)Action,
                };
                // Two packed one-byte fields give a 2-byte payload.
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Replies and unsupported data serialize to an empty array.
            return new byte[0];
        }

        /// <summary>
        /// Chooses the layout from DataType: Response reads the one-byte reply, and every other
        /// value, NotSupported included, reads the two-byte request.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    OutputControlStructReply structObj = new OutputControlStructReply();
                    // Marshal.SizeOf of the reply is 1, so an empty payload is the only input
                    // rejected here.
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
                    // The struct travels boxed in structObject and is unboxed after the call to
                    // pick up the values the base Deserialize set.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (OutputControlStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
                else
                {
                    OutputControlStructRequest structObj = new OutputControlStructRequest();
                    // The request layout needs 2 bytes; a 1-byte payload returns false and leaves
                    // Number and Action at their defaults.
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
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (OutputControlStructRequest)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                // Exceptions from unpacking are printed and reported as false rather than
                // rethrown.
                Console.WriteLine(exp.ToString());
                return false;
            }
        }

        /// <summary>
        /// IsSuccess is one marshalled byte, where zero is false and any nonzero value is true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputControlStructReply
        {
            /// <summary>
            /// SuccessFailure.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputControlStructRequest
        {
            /// <summary>
            /// PortNumber
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte PortID;
            [MarshalAs(UnmanagedType.U1)]
            public byte Action;
        }

        private void MapToAttributs(OutputControlStructReply outputControlStructReply)
        {
            IsSuccess = outputControlStructReply.IsSuccess;
        }

        private void MapToAttributs(OutputControlStructRequest outputControlStructRequest)
        {
            Number = outputControlStructRequest.PortID;
            // Casting the byte to IOCBOutputActions keeps values that have no named member as
            // plain numbers.
            Action = (IOCBOutputActions)outputControlStructRequest.Action;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // NotSupported shows just the type, Response shows the success flag, and any other
            // type shows the port number and action.
            if (DataType == DataTypes.NotSupported)
            {
                stringBuilder.AppendLine($"\t {DataType}");
            }
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine($"\t Is Success: {IsSuccess}");

            }
            else
            {
                stringBuilder.AppendLine($"\t Output Number: {Number}");
                stringBuilder.AppendLine($"\t Action: {Action}");
            }

            return stringBuilder.ToString();
        }
    }
}
