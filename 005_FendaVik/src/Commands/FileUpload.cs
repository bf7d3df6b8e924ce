/*
 * Builds file upload packets and reads their acknowledgements. A request is an 8-byte packed
 * header (packet type, packet ID, data length, file name length) followed by the file name as
 * ASCII bytes and then the raw data. MapToStruct fills the header from the properties, serializes
 * it through the base and appends the two variable parts. A reply is a fixed 6-byte struct of
 * status, packet ID and retry delay, which the byte-array constructor passes to XDeserialize for
 * MapToAttributs to copy into the properties. Only replies are parsed, so building this command
 * from incoming request bytes leaves Type, FileName and Data unset.
 */
namespace FendaVik.Commands
{
    using System;
    using System.Text;
    using System.Linq;
    using System.Runtime.InteropServices;
    using FendaVik.Enums;
    using FendaVik.Commands;
    using FendaVik.Commands.Base;
    public class FileUpload : CommandBase
    {
        /// <summary>
        /// Outgoing requests start here; DataType is forced to Request so that MapToStruct builds
        /// the header and payload.
        /// </summary>
        public FileUpload() : base(CommandTypes.FileUpload)
        {
            DataType = DataTypes.Request;
        }

        public FileUpload(byte[] data) : base(data)
        {
            // The first HeaderSize bytes are skipped, and the boolean result of XDeserialize is
            // not checked.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets packet ID.
        /// </summary>
        public uint PacketID { get; set; }

        /// <summary>
        /// Gets or sets Type.
        /// </summary>
        public FileUploadPacketTypes Type { get; set; }

        /// <summary>
        /// Gets or sets FileName.
        /// </summary>
        public string FileName { get; set; }

        /// <summary>
        /// Gets or sets Data.
        /// </summary>
        public byte[] Data { get; set; }

        /// <summary>
        /// Gets or sets Status.
        /// </summary>
        public FileUploadStatus Status { get; set; }

        /// <summary>
        /// Gets or sets RetreyDelay.
        /// </summary>
        public byte RetryDelay { get; set; }

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // Length is cast to 16 bits and FileNameLength to 8 bits, so they match Data and
                // FileName only while those stay within 65535 and 255 bytes. FileName and Data
                // must be non-null, because their length and encoding are read here.
                FileUploadlStructRequest structObj = new FileUploadlStructRequest()
                {
                    Type = (byte)Type,
                    ID = PacketID,
                    Length = (ushort)Data.Length,
                    FileNameLength = (byte)Encoding.ASCII.GetBytes(FileName).Length
                };
                // Packed with Pack = 1, the header is 1 + 4 + 2 + 1 = 8 bytes.
                byte[] output = Serialize(structObj, Marshal.SizeOf(structObj));

                // Example: FileName "a.txt" with 100 data bytes gives 8 header bytes, then 5 name
                // bytes, then the 100 data bytes, for 113 bytes in total. ASCII encoding maps each
                // name character to one byte.
                output = output.Concat(Encoding.ASCII.GetBytes(FileName)).ToArray();
                output = output.Concat(Data).ToArray();
                return output;
            }
            // Replies and unsupported data produce no payload.
            return new byte[0];
        }

        /// <summary>
        /// Handles only the Response layout. Any other DataType falls through to the final return
        /// false without touching the properties.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    FileUploadlStructReply structObj = new FileUploadlStructReply();
                    // The reply layout is 1 + 4 + 1 = 6 bytes. Shorter input returns false, and
                    // the copy below ignores any bytes past the sixth.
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
                    // The boxed struct is filled through the ref argument and read back from it
                    // with the cast on the next line.
                    Deserialize(ref buffer, buffer.Length, structObj.GetType(), ref structObject);
                    structObj = (FileUploadlStructReply)structObject;
                    MapToAttributs(structObj);
                    return true;
                }
            }
            catch (Exception exp)
            {
                // Exceptions raised while unpacking are written to the console and reported as
                // false.
                Console.WriteLine(exp.ToString());
                return false;
            }
            return false;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FileUploadlStructReply
        {
            /// <summary>
            /// Status Code.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte Status;

            /// <summary>
            /// Packet Id.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public uint ID;

            /// <summary>
            /// Retry Delay.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte RetryDelay;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FileUploadlStructRequest
        {
            /// <summary>
            /// Packet Type.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte Type;

            /// <summary>
            /// Packet ID.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public uint ID;

            /// <summary>
            /// Length of data given by Upload Data.
            /// </summary>
            [MarshalAs(UnmanagedType.U2)]
            public ushort Length;

            /// <summary>
            /// Length of File Name
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte FileNameLength;
        }

        /// <summary>
        /// The status byte is cast straight to the enum, so a value with no named member is kept as
        /// its number.
        /// </summary>
        private void MapToAttributs(FileUploadlStructReply fileUploadlStructReply)
        {
            PacketID= fileUploadlStructReply.ID;
            Status = (FileUploadStatus)fileUploadlStructReply.Status;
            RetryDelay = fileUploadlStructReply.RetryDelay;
        }

        public override string ToString()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();

            // NotSupported prints only the type, and Response prints the packet ID and status.
            if (DataType == DataTypes.NotSupported)
            {
                stringBuilder.AppendLine($"\t {DataType}");
            }
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine($"\t Packet ID: {PacketID}");
                stringBuilder.AppendLine($"\t Status: {Status}");

            }
            else
            {
                // Every remaining data type, including Request, prints the packet ID and packet
                // type.
                stringBuilder.AppendLine($"\t Packet ID: {PacketID}");
                stringBuilder.AppendLine($"\t Type: {Type}");
            }

            return stringBuilder.ToString();
        }

    }
}
