using System;
using System.Linq;
using System.Runtime.InteropServices;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    /// <summary>
    /// This protocol use to receive the holiday configuration, holiday is used by Time Zones
    ///
    /// Only Serialization from PC to KC. Payload structure is...
    /// Byte 1     Byte 2     Byte 3   Byte 4                Byte 5   Byte 6
    /// Start Day  End Day    Month    Year                  Type     Holiday Number
    /// (0-31)     (0-31)     (0-11)   (startDate-1900)
    /// </summary>
    public class Holiday
    {
        /// <summary>
        /// Holiday Number
        /// </summary>
        public byte HolidayNumber { get; set; }
        /// <summary>
        /// Start Date
        /// </summary>
        public DateTime StartDate { get; set; }
        /// <summary>
        /// End Date
        /// </summary>
        public DateTime EndDate { get; set; }
        /// <summary>
        /// HolidayType
        /// </summary>
        public byte HolidayType { get; set; }
        /// <summary>
        /// Status of Repeting Holiday, the year is sent as 0 when set
        /// </summary>
        public bool Repeating { get; set; }

        /// <summary>
        /// Map this class instance into a struct
        /// </summary>
        /// <returns>Holiday Structure</returns>
        public byte[] MapToStruct()
        {
            // Add Holiday Number
            HolidayStruct struct1 = new HolidayStruct
            {
                Number = this.HolidayNumber,
                Type = this.HolidayType,
                StartDay = (Byte)this.StartDate.Day,
                Month = (byte)(this.StartDate.Month - 1),
            };
            if (Repeating == true)
            {
                struct1.Year = (byte)0;
            }
            else
            {
                struct1.Year = Convert.ToByte(this.StartDate.Year - 1900);
            }
            if (this.EndDate != DateTime.MinValue)
            {
                struct1.EndDay = (byte)this.EndDate.Day;
            }

            return Serialize(struct1, Marshal.SizeOf(struct1));
        }

        /// <summary>
        /// Convert a structure to binary data
        /// </summary>
        /// <param name="AStruct"></param>
        /// <param name="structLen"></param>
        /// <returns></returns>
        private byte[] Serialize(Object AStruct, int structLen)
        {
            try
            {
                IntPtr ptr = Marshal.AllocHGlobal(structLen);
                if (ptr == IntPtr.Zero)
                    throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());

                Marshal.StructureToPtr(AStruct, ptr, false);

                // Write the marshalled struct to a byte array
                byte[] packet = new byte[structLen];
                Marshal.Copy(ptr, packet, 0, structLen);
                Marshal.FreeHGlobal(ptr);
                return packet;
            }
            catch (Exception)
            {
            }
            return null;
        }
        
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct HolidayStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte StartDay;
            [MarshalAs(UnmanagedType.U1)]
            public byte EndDay;
            [MarshalAs(UnmanagedType.U1)]
            public byte Month;
            [MarshalAs(UnmanagedType.U1)]
            public byte Year;
            [MarshalAs(UnmanagedType.U1)]
            public byte Type;
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;
        }
    }
}
