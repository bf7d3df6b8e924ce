/*
 * Decodes a seven-byte I/O status block into named boolean flags. The byte-array constructor
 * passes the data to XDeserialize, which copies the leading bytes into unmanaged memory and
 * rebuilds the packed IOStatusStruct from them. That struct then goes to MapToAttributs, where
 * each flag is read as one bit of one byte. The flags have private setters, so this path is the
 * only way they change. An instance made with the parameterless constructor, or from input that is
 * too short or fails to parse, keeps every flag false.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class IOStatus
    {
        #region Constructor
        public IOStatus()
        {
        }

        /// <summary>
        /// The bool result of XDeserialize is discarded, so a caller cannot tell a short or
        /// unparsable buffer from one whose bits are all clear. Bytes after the first seven are
        /// ignored.
        /// </summary>
        public IOStatus(byte[] data)
        {
            XDeserialize(data);
        }
        #endregion

        #region Properties

        /// <summary>
        /// Bits 0, 1 and 2 of the Pin byte, in this order.
        /// </summary>
        public bool FirePin { get; private set; }
        public bool TamperPin { get; private set; }
        public bool DuressPin { get; private set; }

        /// <summary>
        /// Low nibble of the Door byte: bit 0 is door 1, up to bit 3 for door 4.
        /// </summary>
        public bool Door1Unlocked { get; private set; }
        public bool Door2Unlocked { get; private set; }
        public bool Door3Unlocked { get; private set; }
        public bool Door4Unlocked { get; private set; }

        /// <summary>
        /// High nibble of the Door byte: bits 4 to 7 belong to doors 1 to 4.
        /// </summary>
        public bool Door1FB { get; private set; }
        public bool Door2FB { get; private set; }
        public bool Door3FB { get; private set; }
        public bool Door4FB { get; private set; }

        /// <summary>
        /// Bits 0 and 1 of the Egress byte. Bits 2 and 3 of that byte are not read.
        /// </summary>
        public bool Relay5 { get; private set; }
        public bool Relay6 { get; private set; }

        /// <summary>
        /// High nibble of the Egress byte, bits 4 to 7.
        /// </summary>
        public bool Egress1 { get; private set; }
        public bool Egress2 { get; private set; }
        public bool Egress3 { get; private set; }
        public bool Egress4 { get; private set; }

        /// <summary>
        /// Low nibble of the Aux byte. The AuxOut flags below take its high nibble.
        /// </summary>
        public bool AuxIn1 { get; private set; }
        public bool AuxIn2 { get; private set; }
        public bool AuxIn3 { get; private set; }
        public bool AuxIn4 { get; private set; }

        public bool AuxOut1 { get; private set; }
        public bool AuxOut2 { get; private set; }
        public bool AuxOut3 { get; private set; }
        public bool AuxOut4 { get; private set; }


        /// <summary>
        /// Low nibble of the Reader byte. The ReaderNStatus flags take its high nibble.
        /// </summary>
        public bool Reader1Buzzer { get; private set; }
        public bool Reader2Buzzer { get; private set; }
        public bool Reader3Buzzer { get; private set; }
        public bool Reader4Buzzer { get; private set; }

        public bool Reader1Status { get; private set; }
        public bool Reader2Status { get; private set; }
        public bool Reader3Status { get; private set; }
        public bool Reader4Status { get; private set; }

        /// <summary>
        /// Bits 0 to 5 of the Status byte. Bits 6 and 7 are not read.
        /// </summary>
        public bool RTCStatus { get; private set; }
        public bool RAMStatus { get; private set; }
        public bool RTCBatteryTestStatus { get; private set; }
        public bool WatchDogStatus { get; private set; }
        public bool EMMCStatus { get; private set; }
        public bool I2CStatus { get; private set; }
        #endregion

        #region PrivateMethods
        /// <summary>
        /// Returns false and leaves every flag unchanged when data holds fewer bytes than the
        /// packed struct. It also returns false after printing any exception to the console; a null
        /// array, for example, throws at data.Length inside the try.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                IOStatusStruct instance = new IOStatusStruct();
                // Marshal.SizeOf gives the unmanaged size, which is 7 bytes because Pack = 1
                // leaves no padding between the byte fields.
                int structSize = Marshal.SizeOf(instance);
                if (data.Length < structSize) return false;

                // Copies exactly the struct's length, so Deserialize receives an array whose size
                // matches structLen.
                var structByteArray = new byte[structSize];
                for (int i = 0; i < structSize; ++i)
                {
                    structByteArray[i] = data[i];
                }
                // The struct is boxed so Deserialize can replace the object through ref. The cast
                // afterwards unboxes the filled copy, because the value-type local itself cannot
                // be reached by Deserialize.
                object outObj = instance;
                Deserialize(ref structByteArray, structByteArray.Length, instance.GetType(), ref outObj);
                instance = (IOStatusStruct)outObj;
                MapToAttributs(instance);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
            return false;
        }

        /// <summary>
        /// Allocates structLen bytes of unmanaged memory and copies the array into it.
        /// PtrToStructure then builds a new boxed struct of structType from that memory, and the
        /// buffer is freed. The array must hold at least structLen bytes for Marshal.Copy to
        /// succeed.
        /// </summary>
        private void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            IntPtr pMyBuff = Marshal.AllocHGlobal(structLen);
            Marshal.Copy(MyByteArray, 0, pMyBuff, structLen);
            DestObj = Marshal.PtrToStructure(pMyBuff, structType);
            Marshal.FreeHGlobal(pMyBuff);
        }

        /// <summary>
        /// Each flag is one masked bit. Convert.ToBoolean on the int result is true for any nonzero
        /// value. For example, Door = 0x21 sets Door1Unlocked (bit 0) and Door2FB (bit 5) and
        /// clears the other six door flags.
        /// </summary>
        private void MapToAttributs(IOStatusStruct ioStatusStruct)
        {
            FirePin = Convert.ToBoolean(ioStatusStruct.Pin & 0x01);
            TamperPin = Convert.ToBoolean(ioStatusStruct.Pin & 0x02);
            DuressPin = Convert.ToBoolean(ioStatusStruct.Pin & 0x04);

            Door1Unlocked = Convert.ToBoolean(ioStatusStruct.Door & 0x01);
            Door2Unlocked = Convert.ToBoolean(ioStatusStruct.Door & 0x02);
            Door3Unlocked = Convert.ToBoolean(ioStatusStruct.Door & 0x04);
            Door4Unlocked = Convert.ToBoolean(ioStatusStruct.Door & 0x08);

            Door1FB = Convert.ToBoolean(ioStatusStruct.Door & 0x10);
            Door2FB = Convert.ToBoolean(ioStatusStruct.Door & 0x20);
            Door3FB = Convert.ToBoolean(ioStatusStruct.Door & 0x40);
            Door4FB = Convert.ToBoolean(ioStatusStruct.Door & 0x80);

            Relay5 = Convert.ToBoolean(ioStatusStruct.Egress & 0x01);
            Relay6 = Convert.ToBoolean(ioStatusStruct.Egress & 0x02);

            Egress1 = Convert.ToBoolean(ioStatusStruct.Egress & 0x10);
            Egress2 = Convert.ToBoolean(ioStatusStruct.Egress & 0x20);
            Egress3 = Convert.ToBoolean(ioStatusStruct.Egress & 0x40);
            Egress4 = Convert.ToBoolean(ioStatusStruct.Egress & 0x80);

            AuxIn1 = Convert.ToBoolean(ioStatusStruct.Aux & 0x01);
            AuxIn2 = Convert.ToBoolean(ioStatusStruct.Aux & 0x02);
            AuxIn3 = Convert.ToBoolean(ioStatusStruct.Aux & 0x04);
            AuxIn4 = Convert.ToBoolean(ioStatusStruct.Aux & 0x08);

            AuxOut1 = Convert.ToBoolean(ioStatusStruct.Aux & 0x10);
            AuxOut2 = Convert.ToBoolean(ioStatusStruct.Aux & 0x20);
            AuxOut3 = Convert.ToBoolean(ioStatusStruct.Aux & 0x40);
            AuxOut4 = Convert.ToBoolean(ioStatusStruct.Aux & 0x80);


            Reader1Buzzer = Convert.ToBoolean(ioStatusStruct.Reader & 0x01);
            Reader2Buzzer = Convert.ToBoolean(ioStatusStruct.Reader & 0x02);
            Reader3Buzzer = Convert.ToBoolean(ioStatusStruct.Reader & 0x04);
            Reader4Buzzer = Convert.ToBoolean(ioStatusStruct.Reader & 0x08);

            Reader1Status = Convert.ToBoolean(ioStatusStruct.Reader & 0x10);
            Reader2Status = Convert.ToBoolean(ioStatusStruct.Reader & 0x20);
            Reader3Status = Convert.ToBoolean(ioStatusStruct.Reader & 0x40);
            Reader4Status = Convert.ToBoolean(ioStatusStruct.Reader & 0x80);

            RTCStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x01);
            RAMStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x02);
            RTCBatteryTestStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x04);
            WatchDogStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x08);
            EMMCStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x10);
            I2CStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x20);
        }
        #endregion

        #region PublicMethods
        /// <summary>
        /// Lists only the four door-unlocked flags, one tab-indented "name: value" line each; all
        /// other flags are left out of the text.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();
            builder.AppendLine(string.Format("\t {0}: {1}", "Door 1 unlocked", Door1Unlocked));
            builder.AppendLine(string.Format("\t {0}: {1}", "Door 2 unlocked", Door2Unlocked));
            builder.AppendLine(string.Format("\t {0}: {1}", "Door 3 unlocked", Door3Unlocked));
            builder.AppendLine(string.Format("\t {0}: {1}", "Door 4 unlocked", Door4Unlocked));
            return builder.ToString();
        }
        #endregion

        #region StructDefination
        /// <summary>
        /// Pack = 1 keeps the seven bytes contiguous in declared order, matching the positions
        /// MapToAttributs reads. The seventh byte is never mapped.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct IOStatusStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Pin;
            public byte Door;
            public byte Egress;
            public byte Aux;
            public byte Reader;
            public byte Status;
            public byte Unused;
        }
        #endregion
    }
}
