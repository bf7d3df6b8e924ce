using System;
using System.Runtime.InteropServices;

namespace FendaVik.Commands
{
    /// <summary>
    /// IO Status is sent in response to a request for I/O pin states. 
    /// A one value for a bit indicates an active pin. 
    /// In this document, bit 0 is the least significant bit and corresponds to the least significant number. 
    /// The length of each field is indicated by the width of each field.
    /// </summary>
    public class IOStatus
    {
        public IOStatus()
        { }

        public IOStatus(byte[] data)
        {
            if (!XDeserialize(data))
            {
                throw new ArgumentException("Invalid IO status data.", nameof(data));
            }
        }

        /// <summary>
        /// FirePin
        /// 0 = False 1 = Active
        /// </summary>
        public bool FirePin { get; private set; }

        /// <summary>
        /// TamperPin
        /// 0 = False 1 = Active
        /// </summary>
        public bool TamperPin { get; private set; }

        /// <summary>
        /// DuressPin
        /// 0 = False 1 = Active
        /// </summary>
        public bool DuressPin { get; private set; }

        /// <summary>
        /// Indicate if door is in unlocked state or not.
        /// </summary>
        public bool Door1Unlocked { get; private set; }

        /// <summary>
        /// Indicate if door is in unlocked state or not.
        /// </summary>
        public bool Door2Unlocked { get; private set; }

        /// <summary>
        /// Indicate if door is in unlocked state or not.
        /// </summary>
        public bool Door3Unlocked { get; private set; }

        /// <summary>
        /// Indicate if door is in unlocked state or not.
        /// </summary>
        public bool Door4Unlocked { get; private set; }

        /// <summary>
        /// Door1FB
        /// 0 = Closed; 1 = Open
        /// </summary>
        public bool Door1FB { get; private set; }

        /// <summary>
        /// Door2FB
        /// 0 = Closed; 1 = Open
        /// </summary>
        public bool Door2FB { get; private set; }

        /// <summary>
        /// Door3FB
        /// 0 = Closed; 1 = Open
        /// </summary>
        public bool Door3FB { get; private set; }

        /// <summary>
        /// Door4FB
        /// 0 = Closed; 1 = Open
        /// </summary>
        public bool Door4FB { get; private set; }

        /// <summary>
        /// Aux Output Relay5
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Relay5 { get; private set; }

        /// <summary>
        /// Aux Output Relay6
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Relay6 { get; private set; }

        /// <summary>
        /// Egress1
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Egress1 { get; private set; }

        /// <summary>
        /// Egress2
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Egress2 { get; private set; }

        /// <summary>
        /// Egress3
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Egress3 { get; private set; }

        /// <summary>
        /// Egress4
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Egress4 { get; private set; }

        /// <summary>
        /// AuxIn1
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxIn1 { get; private set; }

        /// <summary>
        /// AuxIn2
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxIn2 { get; private set; }

        /// <summary>
        /// AuxIn3
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxIn3 { get; private set; }

        /// <summary>
        /// AuxIn4
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxIn4 { get; private set; }

        /// <summary>
        /// AuxOut1
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxOut1 { get; private set; }

        /// <summary>
        /// AuxOut2
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxOut2 { get; private set; }

        /// <summary>
        /// AuxOut3
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxOut3 { get; private set; }

        /// <summary>
        /// AuxOut4
        /// 0 = False; 1 = Active
        /// </summary>
        public bool AuxOut4 { get; private set; }

        /// <summary>
        /// Reader1Buzzer
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Reader1Buzzer { get; private set; }

        /// <summary>
        /// Reader2Buzzer
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Reader2Buzzer { get; private set; }

        /// <summary>
        /// Reader3Buzzer
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Reader3Buzzer { get; private set; }

        /// <summary>
        /// Reader4Buzzer
        /// 0 = False; 1 = Active
        /// </summary>
        public bool Reader4Buzzer { get; private set; }

        /// <summary>
        /// Reader1Status
        /// 0 = Offline; 1 = Online
        /// </summary>
        public bool Reader1Status { get; private set; }

        /// <summary>
        /// Reader2Status
        /// 0 = Offline; 1 = Online
        /// </summary>
        public bool Reader2Status { get; private set; }

        /// <summary>
        /// Reader3Status
        /// 0 = Offline; 1 = Online
        /// </summary>
        public bool Reader3Status { get; private set; }

        /// <summary>
        /// Reader4Status
        /// 0 = Offline; 1 = Online
        /// </summary>
        public bool Reader4Status { get; private set; }

        public bool RTCStatus { get; private set; }

        public bool RAMStatus { get; private set; }

        public bool RTCBatteryTestStatus { get; private set; }

        public bool WatchDogStatus { get; private set; }

        public bool EMMCStatus { get; private set; }

        public bool I2CStatus { get; private set; }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                IOStatusStruct status = new IOStatusStruct();
                int iSize = Marshal.SizeOf(status);

                if (data.Length < iSize)
                {
                    return false;
                }

                byte[] byData = new byte[iSize];
                for (int i = 0; i < iSize; i++)
                {
                    byData[i] = data[i];
                }

                object obj = status;
                Deserialize(ref byData, byData.Length, status.GetType(), ref obj);
                status = (IOStatusStruct)obj;

                MapToAttributs(status);

                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }

            return false;
        }

        private void Deserialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            IntPtr mybtptr = Marshal.AllocHGlobal(structLen);

            Marshal.Copy(MyByteArray, 0, mybtptr, structLen);

            DestObj = Marshal.PtrToStructure(mybtptr, structType);

            Marshal.FreeHGlobal(mybtptr);
        }

        private void MapToAttributs(IOStatusStruct ioStatusStruct)
        {
            FirePin = Convert.ToBoolean(ioStatusStruct.Pin & 0x1);
            TamperPin = Convert.ToBoolean((ioStatusStruct.Pin & 0x2));
            DuressPin = Convert.ToBoolean((ioStatusStruct.Pin & 0x4));

            Door1Unlocked = Convert.ToBoolean(ioStatusStruct.Door & 0x1);
            Door2Unlocked = Convert.ToBoolean((ioStatusStruct.Door & 0x2));
            Door3Unlocked = Convert.ToBoolean((ioStatusStruct.Door & 0x4));
            Door4Unlocked = Convert.ToBoolean((ioStatusStruct.Door & 0x8));
            Door1FB = Convert.ToBoolean((ioStatusStruct.Door & 0x10));
            Door2FB = Convert.ToBoolean((ioStatusStruct.Door & 0x20));
            Door3FB = Convert.ToBoolean((ioStatusStruct.Door & 0x40));
            Door4FB = Convert.ToBoolean((ioStatusStruct.Door & 0x80));

            Relay5 = Convert.ToBoolean(ioStatusStruct.Egress & 0x1);
            Relay6 = Convert.ToBoolean((ioStatusStruct.Egress & 0x2));

            Egress1 = Convert.ToBoolean((ioStatusStruct.Egress & 0x10));
            Egress2 = Convert.ToBoolean((ioStatusStruct.Egress & 0x20));
            Egress3 = Convert.ToBoolean((ioStatusStruct.Egress & 0x40));
            Egress4 = Convert.ToBoolean((ioStatusStruct.Egress & 0x80));

            AuxIn1 = Convert.ToBoolean(ioStatusStruct.Aux & 0x1);
            AuxIn2 = Convert.ToBoolean((ioStatusStruct.Aux & 0x2));
            AuxIn3 = Convert.ToBoolean((ioStatusStruct.Aux & 0x4));
            AuxIn4 = Convert.ToBoolean((ioStatusStruct.Aux & 0x8));

            AuxOut1 = Convert.ToBoolean((ioStatusStruct.Aux & 0x10));
            AuxOut2 = Convert.ToBoolean((ioStatusStruct.Aux & 0x20));
            AuxOut3 = Convert.ToBoolean((ioStatusStruct.Aux & 0x40));
            AuxOut4 = Convert.ToBoolean((ioStatusStruct.Aux & 0x80));

            Reader1Buzzer = Convert.ToBoolean(ioStatusStruct.Reader & 0x1);
            Reader2Buzzer = Convert.ToBoolean((ioStatusStruct.Reader & 0x2));
            Reader3Buzzer = Convert.ToBoolean((ioStatusStruct.Reader & 0x4));
            Reader4Buzzer = Convert.ToBoolean((ioStatusStruct.Reader & 0x8));
            Reader1Status = Convert.ToBoolean((ioStatusStruct.Reader & 0x10));
            Reader2Status = Convert.ToBoolean((ioStatusStruct.Reader & 0x20));
            Reader3Status = Convert.ToBoolean((ioStatusStruct.Reader & 0x40));
            Reader4Status = Convert.ToBoolean((ioStatusStruct.Reader & 0x80));

            RTCStatus = Convert.ToBoolean(ioStatusStruct.Status & 0x1);
            RAMStatus = Convert.ToBoolean((ioStatusStruct.Status & 0x2));
            RTCBatteryTestStatus = Convert.ToBoolean((ioStatusStruct.Status & 0x4));
            WatchDogStatus = Convert.ToBoolean((ioStatusStruct.Status & 0x8));
            EMMCStatus = Convert.ToBoolean((ioStatusStruct.Status & 0x10));
            I2CStatus = Convert.ToBoolean((ioStatusStruct.Status & 0x20));
        }

        public override string ToString()
        {
            var sb = new System.Text.StringBuilder();

            sb.AppendLine(string.Format("\t {0}: {1}", "Door 1 unlocked", Door1Unlocked));
            sb.AppendLine(string.Format("\t {0}: {1}", "Door 2 unlocked", Door2Unlocked));
            sb.AppendLine(string.Format("\t {0}: {1}", "Door 3 unlocked", Door3Unlocked));
            sb.AppendLine(string.Format("\t {0}: {1}", "Door 4 unlocked", Door4Unlocked));

            return sb.ToString();
        }

        // Sizeof struct 7 Bytes
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOStatusStruct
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
    }
}
