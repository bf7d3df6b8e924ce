/*
 * Sends and reads the command that switches the device's FTP access on or off for a duration. A
 * new instance is a request, and MapToStruct packs IsFTPEnabled as 0xFF or 0, followed by
 * TimeDuration, into a 2-byte payload. A received frame passes through the base class. The bytes
 * after HeaderSize are read as a 3-byte reply (success flag plus error code) when DataType is
 * Response, or otherwise as the 2-byte request layout when at least two bytes are present.
 * ToString shows the request settings, the reply result or just the data type.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class FileTransferProtocol : CommandBase
    {
        public FileTransferProtocol() : base(CommandTypes.FTP)
        {
            DataType = DataTypes.Request;
        }

        public FileTransferProtocol(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        public bool IsFTPEnabled { get; set; }

        /// <summary>
        /// One byte on the wire, so the duration ranges from 0 to 255; this code does not define
        /// its unit.
        /// </summary>
        public byte TimeDuration { get; set; }

        public bool IsSuccess { get; set; }

        public UInt16 ErrorCode { get; set; }

        /// <summary>
        /// Only requests produce a payload; every other data type yields an empty array.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                FTPStruct ftpStruct = new FTPStruct
                {
                    Enabled = (byte) (IsFTPEnabled ? 0xFF : 0),
                    TimeDuration = TimeDuration,
                };

                return Serialize(ftpStruct, Marshal.SizeOf(ftpStruct));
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
                if (DataType == DataTypes.Response)
                {
                    FTPReply ftpReply = new FTPReply();
                    var dataLength = Marshal.SizeOf(ftpReply);
                    // The reply needs 3 bytes; a shorter payload returns false and the properties
                    // keep their defaults.
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = ftpReply;
                    Deserialize(ref newByteArray, newByteArray.Length, ftpReply.GetType(), ref tempStr);
                    ftpReply = (FTPReply)tempStr;

                    MapToAttributs(ftpReply);

                    return true;
                }
                else if (data.Length >= 2)
                {
                    FTPStruct ftpStruct = new FTPStruct();
                    var dataLength = Marshal.SizeOf(ftpStruct);
                    if (data.Length < dataLength)
                    {
                        return false;
                    }

                    // FTPStruct packs to 2 bytes, so a 3-byte payload keeps bytes 0 and 1 only.
                    byte[] newByteArray = new byte[dataLength];
                    for (int i = 0; i < dataLength; i++)
                    {
                        newByteArray[i] = data[i];
                    }

                    object tempStr = ftpStruct;
                    Deserialize(ref newByteArray, newByteArray.Length, ftpStruct.GetType(), ref tempStr);
                    ftpStruct = (FTPStruct)tempStr;
                    MapToAttributs(ftpStruct);
                    return true;
                }
            }
            catch (Exception e)
            {
                // Marshalling errors are written to the console and reported as false; the
                // constructor ignores the result either way.
                Console.WriteLine(e.ToString());
                return false;
            }

            return false;
        }

        private void MapToAttributs(FTPReply ftpReply)
        {
            IsSuccess = ftpReply.IsSuccess;
            ErrorCode = ftpReply.ErrorCode;
        }

        private void MapToAttributs(FTPStruct ftpStruct)
        {
            // Only the exact value 0xFF counts as enabled; for example, 0x01 or 0x80 reads as
            // disabled.
            if (ftpStruct.Enabled == 0xFF)
            {
                IsFTPEnabled = true;
            }
            else
            {
                IsFTPEnabled = false;
            }

            TimeDuration = ftpStruct.TimeDuration;
        }

        public override string ToString()
        {
            StringBuilder exportString = new StringBuilder();

            if (DataType == DataTypes.Request)
            {
                exportString.AppendLine($"\t FTP Enabled: {IsFTPEnabled}");
                exportString.AppendLine($"\t Time Duration: {TimeDuration}");
            }
            else if (DataType == DataTypes.Response)
            {
                exportString.AppendLine($"\t Successful: {IsSuccess}");
                exportString.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                exportString.AppendLine("\t DataType: " + DataType.ToString());
            }

            return exportString.ToString();
        }

        /// <summary>
        /// Packed to 3 bytes: the flag at byte 0 and the error code at bytes 1 and 2.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FTPReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// Packed to 2 bytes: the enable marker, then the duration.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct FTPStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Enabled;

            [MarshalAs(UnmanagedType.U1)]
            public byte TimeDuration;
        }
    }
}
