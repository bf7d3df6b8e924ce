/*
 * Requests a lockdown action and reads the reply. The request is a single action byte built by
 * MapToStruct. The reply is three packed bytes, a success flag and a 16-bit error code, which
 * XDeserialize parses when the byte-array constructor sees a Response and copies into IsSuccess
 * and ErrorCode. Incoming requests are not parsed, so Action stays at its default for them.
 */
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class Lockdown : CommandBase
    {
        /// <summary>
        /// Marks a new instance as a request, so MapToStruct serializes the action byte.
        /// </summary>
        public Lockdown() : base(CommandTypes.Lockdown)
        {
            DataType = DataTypes.Request;
        }

        public Lockdown(byte[] data) : base(data)
        {
            // Strips HeaderSize bytes before parsing; the boolean result of XDeserialize is
            // discarded.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets Action.
        /// </summary>
        public LockdownActions Action { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether IsSuccess.
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Gets or sets ErrorCode.
        /// </summary>
        public UInt16 ErrorCode { get; set; }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                LockdownRequest structObj = new LockdownRequest()
                {
                    Action = (byte)Action
                };
                // The request struct is a single byte.
                return Serialize(structObj, Marshal.SizeOf(structObj));
            }
            // Replies and unsupported data produce an empty payload.
            return new byte[0]; 
        }

        /// <summary>
        /// Parses only replies; every other DataType reaches the final return false and leaves the
        /// properties untouched.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    LockdownReply structObj = new LockdownReply();
                    // One flag byte plus a two-byte error code gives a 3-byte layout; fewer bytes
                    // return false.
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
                    // Deserialize writes through the boxed struct in structObject, which is then
                    // cast back to LockdownReply.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (LockdownReply)structObject;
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
        private struct LockdownReply
        {
            /// <summary>
            /// SuccessFailure.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            /// <summary>
            /// With Pack = 1 the error code sits directly after the flag, at byte offset 1, with no
            /// padding.
            /// </summary>
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct LockdownRequest
        {
            /// <summary>
            /// Lockdown Action
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte Action;
        }

        /// <summary>
        /// Copies both reply fields, so a parsed reply sets IsSuccess and ErrorCode together.
        /// </summary>
        private void MapToAttributs(LockdownReply lockdownReply)
        {
            IsSuccess = lockdownReply.IsSuccess;
            ErrorCode = lockdownReply.ErrorCode;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // ErrorCode is not printed: a Response shows only IsSuccess, and any type other than
            // NotSupported and Response shows Action.
            if (DataType == DataTypes.NotSupported)
            {
                stringBuilder.AppendLine($"\t {DataType}");
            }
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine($"\t IsSuccess: {IsSuccess}");
            }
            else
            {
                stringBuilder.AppendLine($"\t Action: {Action}");
            }

            return stringBuilder.ToString();
        }
    }
}
