/*
 * Represents one reader's configuration as a fixed 51-byte record. Unlike the command classes, it
 * has no header: the byte[] constructor reads the record directly from the start of the array it
 * is given. MapToStruct packs the properties back into the same layout through Utils.Serialize,
 * narrowing each enum to a single byte. Size exposes the record length, and ToString prints the
 * reader number and name.
 */
using FendaVik.Enums;
using FendaVik.Utilities;
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class ReaderConfig
    {
        /// <summary>
        /// Packed layout: number byte, 4-byte record id, 32 name bytes, two 4-byte timings, then
        /// six single-byte settings, 51 bytes in total.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ReaderConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderNumber;

            [MarshalAs(UnmanagedType.U4)]
            public int ReaderRecId;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] ReaderName;

            [MarshalAs(UnmanagedType.U4)]
            public int LEDOnTime;

            [MarshalAs(UnmanagedType.U4)]
            public int BuzzOnTime;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderProtocol;

            [MarshalAs(UnmanagedType.U1)]
            public byte PINActive;

            [MarshalAs(UnmanagedType.U1)]
            public bool ReaderAlive;

            [MarshalAs(UnmanagedType.U1)]
            public byte CSNEndianess;

            [MarshalAs(UnmanagedType.U1)]
            public byte WeigandFormat;
        }

        public ReaderConfig() { }

        /// <summary>
        /// The data must begin at the record itself. Only its first 51 bytes are read, and a
        /// shorter array leaves every property at its default.
        /// </summary>
        public ReaderConfig(byte[] data)
        {
            XDeserialize(data);
        }

        #region Properties And Methods

        public byte ReaderNumber { get; set; }
        public int ReaderRecId { get; set; }
        public string ReaderName { get; set; }
        public int LEDOnTime { get; set; }
        public int BuzzOnTime { get; set; }
        public ReaderDirection ReaderMode { get; set; }
        public ReaderProtocols ReaderProtocol { get; set; }
        public PINActiveModes PINActive { get; set; }
        public bool ReaderAlive { get; set; }
        public byte CSNEndianess { get; set; }
        public WeigandFormats WeigandFormat { get; set; }

        /// <summary>
        /// Marshal.SizeOf of the packed struct returns 51, so a buffer of N consecutive records
        /// spans N × 51 bytes.
        /// </summary>
        public static int Size() { return Marshal.SizeOf(new ReaderConfigStruct()); }

        public byte[] MapToStruct()
        {
            var buf = new ReaderConfigStruct()
            {
                ReaderNumber = ReaderNumber,
                ReaderRecId = ReaderRecId,
                ReaderName = Encoding.ASCII.GetBytes(ReaderName.PadRight(32, ' ')),
                LEDOnTime = LEDOnTime,
                BuzzOnTime = BuzzOnTime,
                ReaderMode = (byte)ReaderMode,
                ReaderProtocol = (byte)ReaderProtocol,
                PINActive = (byte)PINActive,
                ReaderAlive = ReaderAlive,
                CSNEndianess = CSNEndianess,
                WeigandFormat = (byte)WeigandFormat
            };

            // Serializes to exactly the 51-byte layout that XDeserialize reads back.
            return Utils.Serialize(buf, Marshal.SizeOf(buf));
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                var temp = new ReaderConfigStruct();
                var dataLength = Marshal.SizeOf(temp);

                if (data.Length < dataLength)
                    return false;

                byte[] buf = new byte[dataLength];

                for (int i = 0; i < dataLength; i++)
                    buf[i] = data[i];

                object obj = temp;
                CommandBase.Deserialize(ref buf, buf.Length, temp.GetType(), ref obj);

                temp = (ReaderConfigStruct)obj;
                MapToAttributs(temp);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }

        private void MapToAttributs(ReaderConfigStruct readerConfigStruct)
        {
            ReaderNumber = readerConfigStruct.ReaderNumber;
            ReaderRecId = readerConfigStruct.ReaderRecId;
            // The decoded name keeps all 32 bytes, so padding spaces written by MapToStruct come
            // back as trailing spaces.
            ReaderName = Encoding.ASCII.GetString(readerConfigStruct.ReaderName);
            LEDOnTime = readerConfigStruct.LEDOnTime;
            BuzzOnTime = readerConfigStruct.BuzzOnTime;
            // Casting a byte to an enum never fails. A value with no named member is kept as its
            // number.
            ReaderMode = (ReaderDirection)readerConfigStruct.ReaderMode;
            ReaderProtocol = (ReaderProtocols)readerConfigStruct.ReaderProtocol;
            PINActive = (PINActiveModes)readerConfigStruct.PINActive;
            ReaderAlive = readerConfigStruct.ReaderAlive;
            CSNEndianess = readerConfigStruct.CSNEndianess;
            WeigandFormat = (WeigandFormats)readerConfigStruct.WeigandFormat;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            // Only the reader number and name are printed. The other settings are left out of the
            // text.
            sb.AppendLine(string.Format("\t {0}: {1}", "Reader Number", ReaderNumber));
            sb.AppendLine(string.Format("\t {0}: {1}", "Reader Name", ReaderName));

            return sb.ToString();
        }
        #endregion
    }
}
