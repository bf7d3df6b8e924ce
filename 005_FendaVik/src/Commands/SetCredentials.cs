/*
 * Builds and reads the payload of a set-credentials command: either the request that carries a
 * batch of credentials, or the device's response. Outgoing bytes come from MapToStruct, which
 * writes a two-byte header of batch number and user count and then appends each credential's own
 * serialized bytes. Incoming bytes go through the byte-array constructor, which lets the base
 * class consume the header and passes the rest to XDeserialize. That method picks the request or
 * response layout from DataType, copies exactly that many bytes and maps the decoded struct onto
 * properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    //message type 0xA5CD
    public class SetCredentials : CommandBase
    {
        #region - Request - Attribute Summary
        public List<Credential> Credentials { get; set; } = new List<Credential>();
        #endregion
        public byte BatchNumber { get; set; }//index of package.
        public byte NumberOfUsers // total number of users
        {
            get
            {
                // Derived from the list on every read, so it cannot disagree with Credentials; the
                // cast keeps only the low eight bits, so 256 credentials report 0 and 300 report
                // 44.
                return (byte)Credentials.Count();
            }
        }

        #region - Response - Attribute Summary    
        public bool Successful { get; set; }
        public Int16 ErrorCode { get; set; }
        #endregion

        public SetCredentials() : base(CommandTypes.SetCredential) { DataType = DataTypes.Request; }
        /// <summary>
        /// The bool from XDeserialize is dropped here, so a payload shorter than the chosen layout
        /// leaves Successful false and ErrorCode 0 rather than throwing.
        /// </summary>
        public SetCredentials(byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                SetCredentialStruct obj = new SetCredentialStruct()
                {
                    BatchNumber = BatchNumber,
                    NumberOfUsers = NumberOfUsers
                };


                // With Pack = 1 the header is exactly 2 bytes: batch number, then user count.
                byte[] figData = Serialize(obj, Marshal.SizeOf(obj));


                //append the mul-users into this batch
                foreach (var credentialItem in Credentials)
                {
                    // Credentials are appended in list order, with no separator or length prefix
                    // between them.
                    figData = (figData.Concat(credentialItem.MapToStruct())).ToArray();
                }


                return figData;
            }
            else if (DataType == DataTypes.Response)
            {
                // Only the batch number and user count are filled; the remaining response fields
                // stay at their struct defaults.
                SetCredentialResponseStruct obj = new SetCredentialResponseStruct()
                {
                    BatchNumber = BatchNumber,
                    NumberOfUsers = NumberOfUsers
                };

                return Serialize(obj, Marshal.SizeOf(obj));
            }

            // Any other DataType produces an empty payload.
            return new byte[0];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Request)
                {

                    SetCredentialStruct cred = new SetCredentialStruct();
                    // Only the 2-byte header is decoded here; credential bytes that follow it are
                    // not read.
                    int recieveLen = Marshal.SizeOf(cred);

                    if (data.Length < recieveLen)
                    {
                        return false;
                    }

                    // Copying just the struct length means bytes beyond the layout are ignored.
                    byte[] recieveData = new byte[recieveLen];
                    for (int i = 0; i < recieveLen; i++)
                    {
                        recieveData[i] = data[i];
                    }

                    object obj = cred;
                    Deserialize(ref recieveData, recieveData.Length, cred.GetType(), ref obj);
                    cred = (SetCredentialStruct)obj;

                    MapToAttributs(cred);

                    return true;
                }
                else if (DataType == DataTypes.Response)
                {
                    SetCredentialResponseStruct ack = new SetCredentialResponseStruct();
                    // The response layout is 43 bytes with Pack = 1 (1 + 1 + 4 + 16 + 16 + 1 + 1 +
                    // 1 + 2), so any shorter payload returns false.
                    int recieveLen = Marshal.SizeOf(ack);

                    if (data.Length < recieveLen)
                    {
                        return false;
                    }

                    byte[] recieveData = new byte[recieveLen];
                    for (int i = 0; i < recieveLen; i++)
                    {
                        recieveData[i] = data[i];
                    }

                    object obj = ack;
                    Deserialize(ref recieveData, recieveData.Length, ack.GetType(), ref obj);
                    ack = (SetCredentialResponseStruct)obj;

                    // Only Successful and ErrorCode are copied out; the address, card and format
                    // fields decoded with them are not exposed.
                    MapToAttributs(ack);

                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            // Reached when DataType is neither Request nor Response.
            return false;
        }

        private void MapToAttributs(SetCredentialStruct credentialStruct)
        {
        }
        private void MapToAttributs(SetCredentialResponseStruct credentialStruct)
        {
            Successful = credentialStruct.Successful;
            ErrorCode = credentialStruct.ErrorCode;
        }

        /// <summary>
        /// A request renders as an empty string, a response lists success and error code, and any
        /// other type prints just its DataType.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();

            if ((DataType == DataTypes.Request))
            {
            }
            else if ((DataType == DataTypes.Response))
            {
                sb.AppendLine(string.Format("\t {0}: {1}", nameof(Successful), Successful));
                sb.AppendLine(string.Format("\t {0}: {1}", "Error Code", ErrorCode));
            }
            else
            {
                sb.AppendLine(string.Format("\t {0}: {1}", nameof(DataType), DataType.ToString()));
            }

            return sb.ToString();
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct SetCredentialStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte BatchNumber;
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfUsers;
        }
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct SetCredentialResponseStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte BatchNumber;
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfUsers;


            [MarshalAs(UnmanagedType.U4)]
            public int StoreAddress;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] CardNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] FacilityCode;
            [MarshalAs(UnmanagedType.U1)]
            public byte IssueLevel;
            [MarshalAs(UnmanagedType.U1)]
            public byte BitFormat;

            /// <summary>
            /// The status fields sit after 40 bytes of echoed fields, so Successful is at offset 40
            /// and ErrorCode occupies offsets 41 and 42.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public bool Successful;
            [MarshalAs(UnmanagedType.U2)]
            public Int16 ErrorCode;
        }
    }
}
