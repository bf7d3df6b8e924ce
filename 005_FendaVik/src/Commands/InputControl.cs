/*
 * Carries an input port action. Requests hold a port number and an action code in two packed
 * bytes, and replies hold one success byte. MapToStruct packs Number and Action only for requests.
 * The byte-array constructor removes the header and has XDeserialize read the reply layout for
 * Response and the request layout for any other data type. The matching MapToAttributs overload
 * moves the fields into the properties, and ToString prints those that belong to the current data
 * type.
 */
namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using System.Runtime.InteropServices;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class InputControl : CommandBase
    {
        /// <summary>
        /// New instances use the input port action command type and are marked as requests, so
        /// MapToStruct produces the two-byte layout.
        /// </summary>
        public InputControl() : base(CommandTypes.InputPortAction)
        {
            DataType = DataTypes.Request;
        }

        public InputControl(byte[] data) : base(data)
        {
            // The bytes after HeaderSize are the command payload; if it is too short, XDeserialize
            // returns false and the properties keep their defaults.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets Number.
        /// </summary>
        public byte Number { get; set; }

        /// <summary>
        /// Gets or sets Action.
        /// </summary>
        public InputActions Action { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether IsSuccess.
        /// </summary>
        public bool IsSuccess { get; set; }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // PortID carries Number as is, and the action enum is narrowed to its byte value.
                InputControlStructRequest structObj = new InputControlStructRequest()
                {
                    PortID = Number,
                    Action = (byte)Action,
                };
                // Pack = 1 makes the request exactly 2 bytes.
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Only requests are serialized; other data types give an empty payload.
            return new byte[0];
        }

        /// <summary>
        /// Reports success or failure as a bool and never throws. Short input and exceptions from
        /// the base Deserialize both yield false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    InputControlStructReply structObj = new InputControlStructReply();
                    // A one-byte reply layout, so any non-empty payload is long enough.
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
                    structObj = (InputControlStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
                else
                {
                    InputControlStructRequest structObj = new InputControlStructRequest();
                    int structSize = Marshal.SizeOf(structObj);
                    // Requests need 2 bytes. Extra bytes beyond the second are ignored by the copy
                    // loop.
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
                    // After Deserialize fills the boxed struct through the ref argument, the box
                    // is unboxed back into structObj.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (InputControlStructRequest)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                // The exception text goes to the console, and the caller only sees false.
                Console.WriteLine(exp.ToString());
                return false;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputControlStructReply
        {
            /// <summary>
            /// SuccessFailure.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct InputControlStructRequest
        {
            /// <summary>
            /// PortNumber
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte PortID;
            [MarshalAs(UnmanagedType.U1)]
            public byte Action;
        }

        private void MapToAttributs(InputControlStructReply inputControlStructReply)
        {
            IsSuccess = inputControlStructReply.IsSuccess;
        }

        private void MapToAttributs(InputControlStructRequest inputControlStructRequest)
        {
            // PortID is already a byte, so Convert.ToByte returns the same value unchanged.
            Number = Convert.ToByte(inputControlStructRequest.PortID);
            // A byte with no named InputActions member is kept as its numeric value.
            Action = (InputActions)inputControlStructRequest.Action;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // Prints the type alone for NotSupported, the success flag for Response, and the input
            // number and action for any other type.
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
                stringBuilder.AppendLine($"\t Input Number: {Number}");
                stringBuilder.AppendLine($"\t Action: {Action}");
            }

            return stringBuilder.ToString();
        }
    }
}
