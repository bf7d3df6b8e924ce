using FendaVik.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Set Holiday Config - NOT TESTED!
    /// Set the Holiday configration to the controller
    /// Command Code  = 0xA505
    /// </summary>
    public class SetHoliday : CommandBase
    {
        /// <summary>
        /// Constructor
        /// | Field | Type  | Size (Bytes) | Notes |
        /// | ----- | ---   | ---- | -------------- |
        /// |  Command Code | uint32  | 4 | Command Code  (0xA505)    |
        /// </summary>
        public SetHoliday() : base(CommandTypes.SetHoliday)
        {
            DataType = DataTypes.Request;
            Holidays = new List<Holiday>();
        }
        public SetHoliday(byte[] data) : base(data)
        {
            Holidays = new List<Holiday>();
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }
        /// <summary>
        /// BulkPacket = 0 (not support)
        /// </summary>
        public List<Holiday> Holidays { get; set; }
        #region ResponseProperties
        /// <summary>
        /// Represents Response Struct Data
        /// </summary>
        public bool IsSuccess { get; set; }
        /// <summary>
        /// Represents Response Struct Data
        /// </summary>
        public UInt16 ErrorCode { get; set; }
        #endregion
        #region StructsDefinitions
        /// <summary>
        /// Command struct Request
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct HolidayStructRequest
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfDays;
            [MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = (12 * 8))]
            public byte[] Holidays;
        }
        /// <summary>
        /// Command struct for Reply
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct HolidayStructReply
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }
        #endregion
        /// <summary>
        /// Convert attributes to Struct
        /// </summary>
        /// <returns>data</returns>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                List<byte[]> lstHolidays = new List<byte[]>();
                foreach (var holiday in Holidays)
                {
                    lstHolidays.Add(holiday.MapToStruct());
                }
                byte[] h = new byte[12 * 8];
                Array.Copy(lstHolidays.SelectMany(b => b).ToArray(), h, lstHolidays.SelectMany(b => b).ToArray().Length);
                // Create the struct
                var _data = new HolidayStructRequest
                {
                    NumberOfDays = (byte)Holidays.Count(),
                    Holidays = h
                };

                // Calculate total packet size
                var dataSize = Marshal.SizeOf(_data);
                return Serialize(_data, dataSize);
            }
            return new byte[0];
        }
        /// <summary>
        /// Convert Data to struture
        /// </summary>
        /// <param name="data">bytes data</param>
        /// <returns>true success false fail</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var replyStruct = new HolidayStructReply();
                    var replyStructSize = Marshal.SizeOf(replyStruct);

                    if (data.Length < replyStructSize)
                        return false;

                    byte[] replyStructData = new byte[replyStructSize];
                    for (int i = 0; i < replyStructSize; i++)
                        replyStructData[i] = data[i];

                    Object obj = replyStruct;
                    Deserialize(ref replyStructData, replyStructData.Length, replyStruct.GetType(), ref obj);
                    replyStruct = (HolidayStructReply)obj;

                    // Assign Attributes
                    MapToAttributs(replyStruct);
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
        /// Mapping data to Attributes
        /// </summary>
        /// <param name="holidayStruct"></param>
        private void MapToAttributs(HolidayStructReply holidayStruct)
        {
            IsSuccess = holidayStruct.IsSuccess;
            ErrorCode = holidayStruct.ErrorCode;
        }
        public override string ToString()
        {
            var result = new StringBuilder();

            if (DataType == DataTypes.NotSupported)
                result.AppendLine($"\t {DataType.ToString()}");
            if (DataType == DataTypes.Response)
            {
                result.AppendLine($"\t {nameof(IsSuccess)}: {IsSuccess}");
                result.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                result.AppendLine($"\t NumberOfHolidays: {Holidays.Count }");
                foreach (var holiday in Holidays)
                {
                    result.AppendLine($"\t {nameof(holiday.Date)}: {holiday.Date}");
                }
            }

            return result.ToString();
        }


    }
    /// <summary>
    /// Help class to pack the struct traffic
    /// </summary>
    public class Holiday
    {
        public DateTime Date { get; set; }
        public bool Repeating { get; set; }

        public byte[] MapToStruct()
        {
            var holiday = new HolidayStruct();
            if (Repeating)
                holiday.Year = 255;
            else
                holiday.Year = Convert.ToByte(this.Date.Year - 2000);

            DateTime start = new DateTime(this.Date.Year, 1, 1);
            holiday.Day = (short)((this.Date.Date.AddDays(1) - start.Date).TotalDays);
            return Serialize(holiday, Marshal.SizeOf(holiday));
        }
        /// <summary>
        /// Change struct to array of byte 
        /// </summary>
        /// <param name="AStruct"></param>
        /// <param name="structLen"></param>
        /// <returns></returns>
        private byte[] Serialize(object AStruct, int structLen)
        {
            try
            {
                // allocate a byte array for the struct data
                var byteArray = new byte[structLen];

                // Allocate unmanaged memory for the struct
                var buffer = Marshal.AllocHGlobal(structLen);
                if (buffer == IntPtr.Zero)
                {
                    throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());
                }

                // copy the struct into the buffer
                Marshal.StructureToPtr(AStruct, buffer, false);

                // copy the struct into the byte array
                Marshal.Copy(buffer, byteArray, 0, structLen);
                // Free the memory
                Marshal.FreeHGlobal(buffer);

                return byteArray;
            }
            catch (Exception)
            {
            }
            return null;
        }
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct HolidayStruct
        {
            /// <summary>
            /// day of year. from 1 to 365 or from 1 to 366
            /// </summary>
            [MarshalAs(UnmanagedType.U2)]
            public short Day;
            /// <summary>
            /// [2000 - 2255]. 0 means 2000.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte Year;
        }
    }
}
