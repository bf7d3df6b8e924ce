/*
 * Builds and parses a device-key command. A new instance is a Request, and MapToStruct packs
 * IsEnabled, a 16-byte Key and TimeDuration into an 18-byte struct for Serialize; other DataTypes
 * produce an empty payload. The byte-array constructor strips the header. XDeserialize then reads
 * that 18-byte request, or a 3-byte reply holding IsSuccess and ErrorCode for any other DataType.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class SetDeviceKey : CommandBase
    {
        #region StructDefination
        /// <summary>
        /// 18 bytes packed: a one-byte bool, 16 inline key bytes and one duration byte.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct DevicekeyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsEnabled;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] Key;
            [MarshalAs(UnmanagedType.U1)]
            public byte TimeDuration;
        }

        /// <summary>
        /// 3 bytes packed: a one-byte bool followed by a 2-byte error code.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct DevicekeyStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }
        #endregion

        #region Constructor

        public SetDeviceKey() : base(CommandTypes.SetDeviceKey)
        {
            DataType = DataTypes.Request;
        }

        public SetDeviceKey(byte[] data) : base(data)
        {
            // The result is discarded. DataType keeps the value left by base construction and
            // decides which layout is read.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }
        #endregion

        #region Properties
        public bool IsEnabled { get; set; }
        public byte[] Key { get; set; }
        public byte TimeDuration { get; set; }
        public bool IsSuccess { get; private set; }
        public ushort ErrorCode { get; private set; }
        #endregion

        #region Public Methods        
        /// <summary>
        /// Key goes into the struct in the order held, without the reversal the request parser
        /// applies.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Request)
            {
                var instance = new DevicekeyStruct
                {
                    IsEnabled = IsEnabled,
                    Key = Key,
                    TimeDuration = TimeDuration,
                };
                return Serialize(instance, Marshal.SizeOf(instance));
            }
            return new byte[0];
        }

        /// <summary>
        /// Any DataType other than Request is read as the reply. Returns false only for data that
        /// is too short or after an exception; a parsed request reaches the final return true.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (this.DataType != DataTypes.Request)
                {
                    var reply = new DevicekeyStructReply();
                    var replySize = Marshal.SizeOf(reply);
                    if (data.Length < replySize) return false;
                    // Take copies just the reply's three bytes, the same effect as the explicit
                    // copy loop used for the request below.
                    var replyByteArray = data.Take(replySize).ToArray();
                    object replyObj = reply;
                    Deserialize(ref replyByteArray, replyByteArray.Length, reply.GetType(), ref replyObj);
                    MapToAttributs((DevicekeyStructReply)replyObj);
                    return true;
                }
                var instance = new DevicekeyStruct();
                var structSize = Marshal.SizeOf(instance);
                if (data.Length < structSize) return false;
                var structByteArray = new byte[structSize];
                for (int i = 0; i < structSize; ++i)
                {
                    structByteArray[i] = data[i];
                }
                object outObj = instance;
                Deserialize(ref structByteArray, structByteArray.Length, instance.GetType(), ref outObj);
                instance = (DevicekeyStruct)outObj;
                MapToAttributs(instance);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// On a little-endian host the 16 key bytes are stored reversed, so Key[0] holds the last
        /// wire byte. On a big-endian host they are kept in wire order.
        /// </summary>
        private void MapToAttributs(DevicekeyStruct keyStruct)
        {
            IsEnabled = keyStruct.IsEnabled;
            if (BitConverter.IsLittleEndian)
            {
                Key = keyStruct.Key.Reverse().ToArray();
            }
            else
            {
                Key = keyStruct.Key;
            }
            
            TimeDuration = keyStruct.TimeDuration;
        }
        private void MapToAttributs(DevicekeyStructReply keyStruct)
        {
            IsSuccess = keyStruct.IsSuccess;
            ErrorCode = keyStruct.ErrorCode;

        }
        #endregion

        #region Overrides
        /// <summary>
        /// Key is printed as comma-separated hex, so {0xAB, 0x01} gives "0xAB, 0x01". A null Key
        /// prints just "0x".
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();
            if (DataType == DataTypes.Request)
            {
                builder.AppendLine(string.Format("\t IsEnabled: {0}", IsEnabled));
                builder.AppendLine("\t Key: 0x" + BitConverter.ToString(Key ?? new byte[0]).Replace("-", ", 0x"));
                builder.AppendLine(string.Format("\t Time Duration In Minutes: {0}", TimeDuration));
            }
            else
            {
                builder.AppendLine(string.Format("\t Is Success: {0}", IsSuccess));
                builder.AppendLine(string.Format("\t Error Code: {0}", ErrorCode));
            }
            return builder.ToString();
        }
        #endregion
    }
}
