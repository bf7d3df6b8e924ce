/*
 * Builds and parses the FPI control command. A request carries a fixed block of 255 flag bytes,
 * and a reply carries a one-byte success flag followed by a 16-bit error code. Outgoing messages
 * go through MapToStruct, which puts ControlFlags into a packed struct and hands it to the base
 * Serialize. Incoming bytes enter through the byte-array constructor, which strips the header and
 * lets XDeserialize pick the reply or request layout from DataType. One of the MapToAttributs
 * overloads then copies the struct into the public properties, and ToString prints the properties
 * that match DataType.
 */
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class FPIControl : CommandBase
    {
        #region Properties


        /// <summary>
        /// Sized to the 255-byte array that the request layout declares. MapToStruct passes this
        /// array as it is, and parsing a request replaces it with the array read from the payload.
        /// </summary>
        public byte[] ControlFlags { get; set; } = new byte[255];

        /// <summary>
        /// Gets or sets a value indicating whether IsSuccess.
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Gets or sets ErrorCode.
        /// </summary>
        public UInt16 ErrorCode { get; set; }

        #endregion

        /// <summary>
        /// Builds an outgoing request: the command type goes to the base constructor, and DataType
        /// is fixed to Request so that MapToStruct emits the flag block.
        /// </summary>
        public FPIControl() : base(CommandTypes.FPIControl)
        {
            DataType = DataTypes.Request;
        }

        public FPIControl(byte[] data) : base(data)
        {
            // Runs after the base constructor, so the body sees DataType as the base left it. Only
            // the bytes after HeaderSize reach XDeserialize. Its false result on a short payload
            // is discarded, which leaves the properties at their defaults.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                FPIControlStructRequest structObj = new FPIControlStructRequest()
                {
                    FPIControlFlags = ControlFlags,
                };
                // With Pack = 1 the struct measures exactly 255 bytes, and that is the length
                // passed to Serialize.
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Replies and every other data type produce an empty payload.
            return new byte[0];
        }

        /// <summary>
        /// Returns false instead of throwing. Both a payload shorter than the chosen layout and any
        /// exception raised while unpacking end up here.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    FPIControlStructReply structObj = new FPIControlStructReply();
                    // The reply layout packs to 3 bytes: one for the bool and two for the error
                    // code.
                    int structSize = Marshal.SizeOf(structObj);
                    if (data.Length < structSize)
                    {
                        return false;
                    }
                    byte[] buffer = new byte[structSize];
                    // Only the first structSize bytes are copied, so trailing bytes are ignored.
                    // For example, a 5-byte reply payload uses bytes 0 to 2.
                    for (int i = 0; i < structSize; i++)
                    {
                        buffer[i] = data[i];
                    }
                    // The struct is boxed so the base Deserialize can fill it through a ref
                    // object, and it is unboxed back to the struct type afterwards.
                    object structObject = structObj;
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (FPIControlStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
                else
                {
                    // Any DataType other than Response, NotSupported included, is read with the
                    // 255-byte request layout.
                    FPIControlStructRequest structObj = new FPIControlStructRequest();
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
                    structObj = (FPIControlStructRequest)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                Console.WriteLine(exp.ToString());
                return false;
            }
        }

        /// <summary>
        /// U1 marshals the bool as a single byte, where zero reads as false and any other value as
        /// true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FPIControlStructReply
        {
            /// <summary>
            /// SuccessFailure.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FPIControlStructRequest
        {
            /// <summary>
            /// Fpi Control Flags
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 255)]
            public byte[] FPIControlFlags;
        }

        private void MapToAttributs(FPIControlStructReply fpiControlStructReply)
        {
            IsSuccess = fpiControlStructReply.IsSuccess;
            ErrorCode = fpiControlStructReply.ErrorCode;
        }

        private void MapToAttributs(FPIControlStructRequest fpiControlStructRequest)
        {
            ControlFlags = fpiControlStructRequest.FPIControlFlags;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // Requests and unsupported data print only the data type; the flag block itself is
            // never printed.
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
            {
                stringBuilder.AppendLine($"\t {DataType}");
            }
            if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine($"\t Is Success: {IsSuccess}");
                stringBuilder.AppendLine($"\t Error Code: {ErrorCode}");
            }

            return stringBuilder.ToString();
        }
    }
}
