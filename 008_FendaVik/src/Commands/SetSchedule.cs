/*
 * Builds and parses the command that sets a schedule. A request carries a 4-byte header (ID,
 * FirstPersonInReaders, block count) followed by one 40-byte WeeklyBlocks record per entry in
 * Blocks. A reply carries a success flag and error code. To send, construct with the schedule
 * number, set FirstPersonInReaders and add WeeklyBlocks; MapToStruct then writes the header and
 * appends each block's bytes in list order. To read, the byte-array constructor lets CommandBase
 * handle the message header, and XDeserialize parses either the reply or, for any other DataType,
 * the header and the blocks after it. WeeklyBlocks converts between TimeSpan properties and
 * hour/minute byte pairs for seven weekdays and three holiday slots.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using FendaVik.Enums;

namespace FendaVik.Commands
{
    public class SetSchedule : CommandBase
    {
        /// <summary>
        /// Request header layout. Pack = 1 gives 4 bytes: ID at offset 0, FirstPersonInReaders at
        /// 1, and the ushort block count at offsets 2 to 3, with no alignment padding.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte ID;

            [MarshalAs(UnmanagedType.U1)]
            public byte FirstPersonInReaders;

            [MarshalAs(UnmanagedType.U2)]
            public ushort NumberOfWeeklyBlocks;
        }

        /// <summary>
        /// Reply layout: a one-byte bool, then ushort ErrorCode at offset 1. The struct is 3 bytes
        /// because Pack = 1 suppresses padding.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        #region Properties
        /// <summary>
        /// Serialized in list order after the header. Its Count is also what MapToStruct writes
        /// into NumberOfWeeklyBlocks.
        /// </summary>
        public List<WeeklyBlocks>Blocks { get; set; } = new List<WeeklyBlocks>();
        /// <summary>
        /// Set only by the request constructor or by parsing, so callers cannot change it after
        /// construction.
        /// </summary>
        public byte ID { get; private set; }
        public byte FirstPersonInReaders { get; set; }
        public bool IsSuccess { get; set; }
        public ushort ErrorCode { get; set; }
        #endregion

        /// <summary>
        /// Request constructor. DataType becomes Request and ID becomes the given number;
        /// FirstPersonInReaders starts at 0 and Blocks starts empty.
        /// </summary>
        public SetSchedule(byte number) : base(CommandTypes.S2CSetSchedule)
        {
            this.DataType = DataTypes.Request;
            this.ID = number;
        }

        /// <summary>
        /// Bytes after the base class's HeaderSize go to XDeserialize, whose result is discarded. A
        /// payload too short for its struct leaves properties at their defaults and Blocks empty.
        /// </summary>
        public SetSchedule(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(base.HeaderSize).ToArray());
        }

        #region Override
        protected override byte[] MapToStruct()
        {
            if(DataType == DataTypes.Request)
            {
                ScheduleConfigStruct scheduleConfigStruct = new ScheduleConfigStruct
                {
                    ID=this.ID,
                    FirstPersonInReaders = this.FirstPersonInReaders,
                    NumberOfWeeklyBlocks = (ushort)this.Blocks.Count,
                };
                byte[] data = Serialize(scheduleConfigStruct, Marshal.SizeOf(scheduleConfigStruct));
                // Each block adds WeeklyBlocks.Size() bytes, so a request with two blocks is 4 + 2
                // × 40 = 84 bytes. Each Concat builds a new array.
                foreach(var block in Blocks)
                {
                    data=data.Concat(block.MapToStruct()).ToArray();
                }
                return data;
            }
            // A non-request instance yields a single zero byte instead of a payload.
            return new byte[1];
        }
        #endregion
        #region Private Methods
        private Boolean XDeserialize(Byte[] data)
        {
            try
            {
                // is Response Message
                if(this.DataType == DataTypes.Response)
                {
                    // Response parsing copies only the first 3 bytes into the reply struct; any
                    // later bytes are ignored.
                    ScheduleReplyStruct scheduleReplyStruct = new ScheduleReplyStruct();
                    int structSize = Marshal.SizeOf(scheduleReplyStruct);
                    if (data.Length < structSize)
                        return false;
                    byte[] structData = new byte[structSize];
                    for (int i = 0; i < structSize; i++)
                        structData[i] = data[i];
                    object obj = scheduleReplyStruct;
                    Deserialize(ref structData, structData.Length, scheduleReplyStruct.GetType(), ref obj);
                    scheduleReplyStruct = (ScheduleReplyStruct)obj;
                    MapToAttributs(scheduleReplyStruct);
                    return true;
                }
                // Every non-Response DataType is read as a schedule request: the 4-byte header
                // first, then the blocks that follow it.
                ScheduleConfigStruct scheduleConfigStruct = new ScheduleConfigStruct();
                int scheduleStructSize = Marshal.SizeOf(scheduleConfigStruct);
                // A payload under 4 bytes returns false with nothing parsed and Blocks left empty.
                if (data.Length < scheduleStructSize)
                    return false;
                byte[] scheduleStructData = new byte[scheduleStructSize];
                for (int i = 0; i < scheduleStructSize; i++)
                    scheduleStructData[i] = data[i];
                object obj1 = scheduleConfigStruct;
                Deserialize(ref scheduleStructData, scheduleStructData.Length, scheduleConfigStruct.GetType(), ref obj1);
                scheduleConfigStruct = (ScheduleConfigStruct)obj1;
                // NumberOfWeeklyBlocks is read but not stored. The number of blocks comes from the
                // payload length below instead.
                MapToAttributs(scheduleConfigStruct);

                if(data.Length > 3)
                {
                    int i = 0;
                    // Drops the 4-byte header and a trailing MessageFooterStruct, then splits the
                    // rest into consecutive 40-byte chunks. The counter i grows once per byte in
                    // source order, so i / 40 is 0 for bytes 0 to 39, 1 for bytes 40 to 79, and so
                    // on. With a footer of F bytes and a payload of 4 + 80 + F bytes, Take keeps
                    // 80 bytes and yields two chunks. If the payload is shorter than header plus
                    // footer, Take gets a negative count and yields no chunks.
                    byte[][] weeklyScheduleData = data.Skip(scheduleStructSize).Take(data.Length - (scheduleStructSize + Marshal.SizeOf(new MessageFooterStruct()))).GroupBy(_ => i++ / WeeklyBlocks.Size())
                     .Select(s => s.ToArray()).ToArray();
                    foreach(var item in weeklyScheduleData)
                    {
                        // A final chunk shorter than 40 bytes still becomes a WeeklyBlocks. Its
                        // parse fails the size check, so all its times stay at zero.
                        Blocks.Add(new WeeklyBlocks(item));
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception while building blocks leaves any blocks added before it in Blocks.
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        private void MapToAttributs(ScheduleConfigStruct scheduleConfigStruct)
        {
            this.ID = scheduleConfigStruct.ID;
            this.FirstPersonInReaders = scheduleConfigStruct.FirstPersonInReaders;
        }

        private void MapToAttributs(ScheduleReplyStruct replyStruct)
        {
            this.IsSuccess = replyStruct.IsSuccess;
            this.ErrorCode = replyStruct.ErrorCode;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Returns the request header size, 4 bytes, not the size of a whole message or payload.
        /// </summary>
        public static int Size()
        {
            ScheduleConfigStruct inStruct = new ScheduleConfigStruct();
            return Marshal.SizeOf(inStruct);
        }
        #endregion

        public override string ToString()
        {
            var sb = new StringBuilder();
            if (this.DataType == DataTypes.NotSupported || this.DataType == DataTypes.Request)
            {
                sb.AppendLine(DataType.ToString());
            }
            // A Response shows only the reply fields. Any other type shows the header fields and
            // the block count, but not the block times.
            if (DataType == DataTypes.Response)
            {
                sb.AppendLine($"\t {"IsSuccess"}: {IsSuccess}");
                sb.AppendLine($"\t {"Error Code"}: {ErrorCode}");
            }
            else
            {
                sb.AppendLine($"\t Schedules #{ID}");
                sb.AppendLine($"\t First Person In Readers: {FirstPersonInReaders}");
                sb.AppendLine($"\t Weekly Blocks: {Blocks.Count}");
            }

            return sb.ToString();
        }
    }
    /// <summary>
    /// Holds ten start/stop periods (seven weekdays and three holiday slots) as TimeSpans. They are
    /// exchanged as 40 raw bytes: start hour, start minute, stop hour and stop minute for each
    /// period.
    /// </summary>
    public class WeeklyBlocks
    {
        /// <summary>
        /// Pack = 1 and forty U1 fields give 40 bytes. Field order is the wire order, Monday first
        /// and Holiday3 last, so reordering fields changes the message format.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct WeekStruct
        {
            #region Monday
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStopMinute;
            #endregion

            #region Tuesday
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStopMinute;
            #endregion

            #region Wednesday
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStopMinute;
            #endregion

            #region Thursday
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStopMinute;
            #endregion

            #region Friday
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStopMinute;
            #endregion

            #region Saturday
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStopMinute;
            #endregion

            #region Sunday
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStopMinute;
            #endregion

            #region Holiday1
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StopMinute;
            #endregion

            #region Holiday2
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StopMinute;
            #endregion

            #region Holiday3
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StopMinute;
            #endregion
        }

        #region Properties
        /// <summary>
        /// Every time defaults to zero, so an unset period serializes as hour 0, minute 0 for both
        /// start and stop.
        /// </summary>
        public TimeSpan MondayStart { get; set; } = new TimeSpan(0);
        public TimeSpan MondayStop { get; set; } = new TimeSpan(0);
        public TimeSpan TuesdayStart { get; set; } = new TimeSpan(0);
        public TimeSpan TuesdayStop { get; set; } = new TimeSpan(0);
        public TimeSpan WednesdayStart { get; set; } = new TimeSpan(0);
        public TimeSpan WednesdayStop { get; set; } = new TimeSpan(0);
        public TimeSpan ThursdayStart { get; set; } = new TimeSpan(0);
        public TimeSpan ThursdayStop { get; set; } = new TimeSpan(0);
        public TimeSpan FridayStart { get; set; } = new TimeSpan(0);
        public TimeSpan FridayStop { get; set; } = new TimeSpan(0);
        public TimeSpan SaturdayStart { get; set; } = new TimeSpan(0);
        public TimeSpan SaturdayStop { get; set; } = new TimeSpan(0);
        public TimeSpan SundayStart { get; set; } = new TimeSpan(0);
        public TimeSpan SundayStop { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday1Start { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday1Stop { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday2Start { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday2Stop { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday3Start { get; set; } = new TimeSpan(0);
        public TimeSpan Holiday3Stop { get; set; } = new TimeSpan(0);
        #endregion

        /// <summary>
        /// Creates a block whose ten periods all run from 00:00 to 00:00 until set.
        /// </summary>
        public WeeklyBlocks()
        {
        }

        /// <summary>
        /// Parses one 40-byte chunk. The success flag is discarded, so fewer than 40 bytes leaves
        /// every time at zero.
        /// </summary>
        public WeeklyBlocks(byte[] data)
        {
            XDeserialize(data);
        }

        #region Public Methods
        /// <summary>
        /// Always 40; SetSchedule uses it to split a received payload into blocks.
        /// </summary>
        public static int Size()
        {
            WeekStruct inStruct = new WeekStruct();
            return Marshal.SizeOf(inStruct);
        }

        public byte[] MapToStruct()
        {
            // Only the Hours and Minutes components are sent; days and seconds are dropped. For
            // example, a TimeSpan of 1 day 2 h 30 min 15 s goes out as hour 2, minute 30.
            WeekStruct structWeek = new WeekStruct
            {
                MondayStartHour = (byte)MondayStart.Hours,
                MondayStartMinute=(byte)MondayStart.Minutes,
                MondayStopHour=(byte)MondayStop.Hours,
                MondayStopMinute=(byte)MondayStop.Minutes,
                    
                TuesdayStartHour = (byte)TuesdayStart.Hours,
                TuesdayStartMinute = (byte)TuesdayStart.Minutes,
                TuesdayStopHour = (byte)TuesdayStop.Hours,
                TuesdayStopMinute = (byte)TuesdayStop.Minutes,

                WednesdayStartHour = (byte)WednesdayStart.Hours,
                WednesdayStartMinute = (byte)WednesdayStart.Minutes,
                WednesdayStopHour = (byte)WednesdayStop.Hours,
                WednesdayStopMinute = (byte)WednesdayStop.Minutes,

                ThursdayStartHour = (byte)ThursdayStart.Hours,
                ThursdayStartMinute = (byte)ThursdayStart.Minutes,
                ThursdayStopHour = (byte)ThursdayStop.Hours,
                ThursdayStopMinute = (byte)ThursdayStop.Minutes,

                FridayStartHour = (byte)FridayStart.Hours,
                FridayStartMinute = (byte)FridayStart.Minutes,
                FridayStopHour = (byte)FridayStop.Hours,
                FridayStopMinute = (byte)FridayStop.Minutes,

                SaturdayStartHour = (byte)SaturdayStart.Hours,
                SaturdayStartMinute = (byte)SaturdayStart.Minutes,
                SaturdayStopHour = (byte)SaturdayStop.Hours,
                SaturdayStopMinute = (byte)SaturdayStop.Minutes,

                SundayStartHour = (byte)SundayStart.Hours,
                SundayStartMinute = (byte)SundayStart.Minutes,
                SundayStopHour = (byte)SundayStop.Hours,
                SundayStopMinute = (byte)SundayStop.Minutes,

                Holiday1StartHour = (byte)Holiday1Start.Hours,
                Holiday1StartMinute = (byte)Holiday1Start.Minutes,
                Holiday1StopHour = (byte)Holiday1Stop.Hours,
                Holiday1StopMinute = (byte)Holiday1Stop.Minutes,

                Holiday2StartHour = (byte)Holiday2Start.Hours,
                Holiday2StartMinute = (byte)Holiday2Start.Minutes,
                Holiday2StopHour = (byte)Holiday2Stop.Hours,
                Holiday2StopMinute = (byte)Holiday2Stop.Minutes,

                Holiday3StartHour = (byte)Holiday3Start.Hours,
                Holiday3StartMinute = (byte)Holiday3Start.Minutes,
                Holiday3StopHour = (byte)Holiday3Stop.Hours,
                Holiday3StopMinute = (byte)Holiday3Stop.Minutes,                    
            };
            // Serialization goes through Utilities.Utils, while parsing below goes through
            // CommandBase.Deserialize.
            return Utilities.Utils.Serialize(structWeek, Marshal.SizeOf(structWeek));
        }
        #endregion

        #region Private Methods
        private Boolean XDeserialize(Byte[] data)
        {
            try
            {
                {
                    WeekStruct weekStruct = new WeekStruct();
                    int structSize = Marshal.SizeOf(weekStruct);
                    // Only the first 40 bytes are copied; longer input is accepted and the extra
                    // bytes ignored.
                    if (data.Length < structSize)
                        return false;
                    byte[] structData = new byte[structSize];
                    for (int i = 0; i < structSize; i++)
                        structData[i] = data[i];
                    object obj = weekStruct;
                    // Deserialize fills the boxed copy in obj, so the result must be unboxed back
                    // into weekStruct before mapping.
                    CommandBase.Deserialize(ref structData, structData.Length, weekStruct.GetType(), ref obj);
                    weekStruct = (WeekStruct)obj;
                    MapToAttributs(weekStruct);
                }
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
        }
        private void MapToAttributs(WeekStruct weekStruct)
        {
            // TimeSpan(h, m, 0) accepts any byte value and carries overflow into larger units. A
            // received hour of 25 becomes 1.01:00:00, whose Hours component is 1, so serializing
            // it again sends hour 1, not 25. A minute of 75 becomes 01:15:00 and goes out again as
            // hour 1, minute 15.
            this.MondayStart = new TimeSpan(weekStruct.MondayStartHour, weekStruct.MondayStartMinute, 0);
            this.MondayStop = new TimeSpan(weekStruct.MondayStopHour, weekStruct.MondayStopMinute, 0);
            this.TuesdayStart= new TimeSpan(weekStruct.TuesdayStartHour, weekStruct.TuesdayStartMinute, 0);
            this.TuesdayStop = new TimeSpan(weekStruct.TuesdayStopHour, weekStruct.TuesdayStopMinute, 0);
            this.WednesdayStart= new TimeSpan(weekStruct.WednesdayStartHour, weekStruct.WednesdayStartMinute, 0);
            this.WednesdayStop= new TimeSpan(weekStruct.WednesdayStopHour, weekStruct.WednesdayStopMinute, 0);
            this.ThursdayStart= new TimeSpan(weekStruct.ThursdayStartHour, weekStruct.ThursdayStartMinute, 0);
            this.ThursdayStop = new TimeSpan(weekStruct.ThursdayStopHour, weekStruct.ThursdayStopMinute, 0);
            this.FridayStart = new TimeSpan(weekStruct.FridayStartHour, weekStruct.FridayStartMinute, 0);
            this.FridayStop = new TimeSpan(weekStruct.FridayStopHour, weekStruct.FridayStopMinute, 0);
            this.SaturdayStart= new TimeSpan(weekStruct.SaturdayStartHour, weekStruct.SaturdayStartMinute, 0);
            this.SaturdayStop = new TimeSpan(weekStruct.SaturdayStopHour, weekStruct.SaturdayStopMinute, 0);
            this.SundayStart = new TimeSpan(weekStruct.SundayStartHour, weekStruct.SundayStartMinute, 0);
            this.SundayStop= new TimeSpan(weekStruct.SundayStopHour, weekStruct.SundayStopMinute, 0);
            this.Holiday1Start= new TimeSpan(weekStruct.Holiday1StartHour, weekStruct.Holiday1StartMinute, 0);
            this.Holiday1Stop= new TimeSpan(weekStruct.Holiday1StopHour, weekStruct.Holiday1StopMinute, 0);
            this.Holiday2Start = new TimeSpan(weekStruct.Holiday2StartHour, weekStruct.Holiday2StartMinute, 0);
            this.Holiday2Stop= new TimeSpan(weekStruct.Holiday2StopHour, weekStruct.Holiday2StopMinute, 0);
            this.Holiday3Start= new TimeSpan(weekStruct.Holiday3StartHour, weekStruct.Holiday3StartMinute, 0);
            this.Holiday3Stop= new TimeSpan(weekStruct.Holiday3StopHour, weekStruct.Holiday3StopMinute, 0);
        }
        #endregion
        #region Override
        /// <summary>
        /// TimeSpan's default format prints each value as hh:mm:ss, such as 08:30:00. A day prefix
        /// appears when a received hour or minute overflowed into days.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();            
            sb.AppendLine("\t Monday Start: " + this.MondayStart.ToString());
            sb.AppendLine("\t Monday Stop: " + this.MondayStop.ToString());
            sb.AppendLine("\t Tuesday Start: " + this.TuesdayStart.ToString());
            sb.AppendLine("\t Tuesday Stop: " + this.TuesdayStop.ToString());
            sb.AppendLine("\t Wednesday Start: " + this.WednesdayStart.ToString());
            sb.AppendLine("\t Wednesday Stop: " + this.WednesdayStop.ToString());
            sb.AppendLine("\t Thursday Start: " + this.ThursdayStart.ToString());
            sb.AppendLine("\t Thursday Stop: " + this.ThursdayStop.ToString());
            sb.AppendLine("\t Friday Start: " + this.FridayStart.ToString());
            sb.AppendLine("\t Friday Stop: " + this.FridayStop.ToString());
            sb.AppendLine("\t Saturday Start: " + this.SaturdayStart.ToString());
            sb.AppendLine("\t Saturday Stop: " + this.SaturdayStop.ToString());
            sb.AppendLine("\t Sunday Start: " + this.SundayStart.ToString());
            sb.AppendLine("\t Sunday Stop: " + this.SundayStop.ToString());
            sb.AppendLine("\t Holiday1 Start: " + this.Holiday1Start.ToString());
            sb.AppendLine("\t Holiday1 Stop: " + this.Holiday1Stop.ToString());
            sb.AppendLine("\t Holiday2 Start: " + this.Holiday2Start.ToString());
            sb.AppendLine("\t Holiday2 Stop: " + this.Holiday2Stop.ToString());
            sb.AppendLine("\t Holiday3 Start: " + this.Holiday3Start.ToString());
            sb.AppendLine("\t Holiday3 Stop: " + this.Holiday3Stop.ToString());
            return sb.ToString();
        }
        #endregion
    }
}
