/*
 * Encodes and decodes an output port action with a duration. On the wire the port byte is the
 * output number plus 100. MapToStruct adds this offset while packing port, action and a 32-bit
 * duration into 6 bytes, and the request overload of MapToAttributs subtracts it when a captured
 * request is decoded. Replies are a single success byte. The byte-array constructor strips the
 * header, and XDeserialize selects the reply layout for Response and the request layout for every
 * other data type before copying the result into the properties.
 */
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class OutputControl : CommandBase
    {
        /// <summary>
        /// Uses the output port action command type and marks the instance as a request, so
        /// MapToStruct serializes port, action and duration.
        /// </summary>
        public OutputControl() : base(CommandTypes.OutputPortAction)
        {
            DataType = DataTypes.Request;
        }

        public OutputControl(byte[] data) : base(data)
        {
            // The payload begins after HeaderSize bytes; a failed parse is not reported back to
            // the caller.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets Number.
        /// </summary>
        public byte Number { get; set; }

        /// <summary>
        /// Gets or sets Action.
        /// </summary>
        public IOActions Action { get; set; }

        /// <summary>
        /// Gets or sets Duration.
        /// </summary>
        public uint Duration { get; set; }

        // <summary>
        /// Gets or sets a value indicating whether IsSuccess.
        /// </summary>
        public bool IsSuccess { get; set; }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // Example: Number 5 is sent as port 105. Convert.ToByte throws OverflowException
                // once the sum passes 255, that is for any Number above 155, and nothing here
                // catches it, so the exception reaches the caller.
                OutputControlStructRequest structObj = new OutputControlStructRequest()
                {
                    PortID = Convert.ToByte(100 + Number),
                    Action = (byte)Action,
                    Duration = Duration
                };
                // Pack = 1 gives 1 + 1 + 4 = 6 bytes.
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Replies and unsupported data serialize to an empty array.
            return new byte[0];
        }

        /// <summary>
        /// Returns false for a short payload or a caught exception, and true once the chosen layout
        /// has been copied into the properties.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    OutputControlStructReply structObj = new OutputControlStructReply();
                    // The reply is one byte, so only an empty payload is too short.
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
                    structObj = (OutputControlStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
                else
                {
                    OutputControlStructRequest structObj = new OutputControlStructRequest();
                    // The request layout needs 6 bytes; with fewer, the method returns false
                    // before any property changes.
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
                    // The boxed struct comes back through the ref argument and is unboxed to read
                    // the request fields.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (OutputControlStructRequest)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                // Exceptions from unpacking, including the OverflowException from the port offset,
                // are printed and turned into false.
                Console.WriteLine(exp.ToString());
                return false;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputControlStructReply
        {
            /// <summary>
            /// Success Failure Send Request.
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
            /// <summary>
            /// Duration starts at byte offset 2 because Pack = 1 removes padding before the
            /// four-byte field.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public uint Duration;
        }


        private void MapToAttributs(OutputControlStructReply outputControlStructReply)
        {
            IsSuccess = outputControlStructReply.IsSuccess;
        }

        private void MapToAttributs(OutputControlStructRequest outputControlStructRequest)
        {
            // Example: port 105 decodes to Number 5. A port below 100 makes the difference
            // negative, so Convert.ToByte throws OverflowException, and the catch in XDeserialize
            // turns that into a false result.
            Number = Convert.ToByte(outputControlStructRequest.PortID - 100);
            // An action byte with no named IOActions member is kept as its number.
            Action = (IOActions)outputControlStructRequest.Action;
            Duration = outputControlStructRequest.Duration;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // NotSupported prints the type, Response the success flag, and any other type the
            // number, action and duration.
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
                stringBuilder.AppendLine($"\t Duration: {Duration}");
            }

            return stringBuilder.ToString();
        }
    }
}
