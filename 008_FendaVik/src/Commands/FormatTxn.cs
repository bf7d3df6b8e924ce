using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// To format the data base
    /// </summary>
    public class FormatTxn : CommandBase
    {
        #region Pub_Classes

        public FormatTxn() : base(CommandTypes.Format)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// Deserialise the command
        /// </summary>
        /// <param name="data">Byte data from listening tcp connection</param>
        public FormatTxn(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #endregion Pub_Classes
        #region Properties

        /// <summary>
        /// Defines the Format options
        /// </summary>
        /// <value>The format transaction.</value>
        public FormatTransactionOptions formatTransaction { get; set; }

        /// <summary>
        /// To set the operation for formate whether success or failure
        /// </summary>
        /// <value><c>true</c> if this instance is success; otherwise, <c>false</c>.</value>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// In the case of failure the error code returned
        /// </summary>
        /// <value>The error code.</value>
        public ushort ErrorCode { get; set; }

        #endregion Properties
        #region Overrides

        /// <summary>
        /// Maps to struct.
        /// </summary>
        /// <returns>byte[].</returns>
        protected override byte[] MapToStruct()
        {
            return new byte[] { (byte)formatTransaction };
        }

        /// <summary>
        /// Deserialise the byte array data into the struct
        /// </summary>
        /// <param name="data">Byte array data recieved from socket connection</param>
        /// <returns>Status, success or failure</returns>
        bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    FormatTxnStructReply deviceConfigStruct = new FormatTxnStructReply();
                    int size = Marshal.SizeOf(deviceConfigStruct);

                    if (data.Length < size)
                        return false;

                    byte[] buffer = new byte[size];
                    for (int index = 0; index < size; ++index)
                        buffer[index] = data[index];

                    object obj = deviceConfigStruct;
                    Deserialize(ref buffer, buffer.Length, obj.GetType(), ref obj);
                    deviceConfigStruct = (FormatTxnStructReply)obj;

                    MapToAttributs(deviceConfigStruct);
                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            return false;
        }

        /// <summary>
        /// Struct to define the format of transaction response
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct FormatTxnStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        /// <summary>
        /// Map the struct data to attributes
        /// </summary>
        /// <param name="formatTxnStructReply">struct</param>
        private void MapToAttributs(FormatTxnStructReply formatTxnStructReply)
        {
            IsSuccess = formatTxnStructReply.IsSuccess;
            ErrorCode = formatTxnStructReply.ErrorCode;
        }

        /// <summary>
        /// Udefined to string commad
        /// </summary>
        /// <returns>string data response</returns>
        public override string ToString()
        {
            StringBuilder message = new StringBuilder();

            if (DataType == FendaVik.Enums.DataTypes.NotSupported || DataType == FendaVik.Enums.DataTypes.Request)
            {
                message.AppendLine(string.Format("\t {0}", DataType.ToString()));
            }

            if (DataType == FendaVik.Enums.DataTypes.Response)
            {
                message.AppendLine(string.Format("\t {0}: {1}", "IsSuccess", IsSuccess));
                message.AppendLine(string.Format("\t {0}: {1}", "Error Code", ErrorCode));
            }

            return message.ToString();
        }

        #endregion
    }
}
