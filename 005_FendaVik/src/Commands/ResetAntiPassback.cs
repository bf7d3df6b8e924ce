/*
 * Command of type ResetAntiPassback whose request payload is the single fixed byte 0xAA and whose
 * reply is one byte read as IsSuccess. The parameterless constructor sets Request. The byte-array
 * constructor passes data to the base, skips HeaderSize bytes and decodes the rest only when
 * DataType is Response.
 */
using FendaVik.Enums;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;


namespace FendaVik.Commands
{
    public class ResetAntiPassback : CommandBase
    {
        #region Inits

        public ResetAntiPassback()
            : base(CommandTypes.ResetAntiPassback)
        {
            DataType = DataTypes.Request;
        }

        public ResetAntiPassback(byte[] data)
            : base(data)
        {
            // The result is ignored, so a short or failed reply leaves IsSuccess false.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #endregion

        #region Properties

        public bool IsSuccess { get; set; }

        #endregion

        #region Serialization
        /// <summary>
        /// Any type other than Request produces an empty payload.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
                return new byte[] { 0xAA };
            
            return new byte[0];
        }

        /// <summary>
        /// Decodes only a Response; other types return true with nothing read. A reply needs at
        /// least one byte, and extra bytes are ignored. Exceptions are printed and return false.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    ResetAntiPassbackStructReply structureObject = new ResetAntiPassbackStructReply(); 
                    int size = Marshal.SizeOf(structureObject); 
                    if (data.Length < size)
                        return false;
                    byte[] bytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        bytes[i] = data[i];

                    object obj = structureObject;
                    Deserialize(ref bytes, bytes.Length, structureObject.GetType(), ref obj);

                    structureObject = (ResetAntiPassbackStructReply)obj;
                    MapToAttributs(structureObject);
                    return true;
                }
                return true;
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
                return false;
            }
        }
        private void MapToAttributs(ResetAntiPassbackStructReply inputControlStructReply)
        {
            IsSuccess = inputControlStructReply.IsSuccess;
        }

        #endregion

        /// <summary>
        /// NotSupported shows the type, Response shows IsSuccess, and anything else prints a fixed
        /// label.
        /// </summary>
        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            if (DataType == DataTypes.NotSupported)
                stringBuilder.AppendLine("\t " + DataType.ToString());
            else if (DataType == DataTypes.Response)
            {
                stringBuilder.AppendLine(string.Format("\t Is Success: {0}", IsSuccess));
            }
            else
                stringBuilder.AppendLine("\t Reset Anti-Passback");

            return stringBuilder.ToString();
        }
        #region Structs
        /// <summary>
        /// A single byte marshalled as a bool, where any nonzero value reads as true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ResetAntiPassbackStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
        }

        #endregion
    }
}
