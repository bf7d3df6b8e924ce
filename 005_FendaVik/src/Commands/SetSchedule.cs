/*
 * Builds and parses a schedule message made of a 3-byte header followed by fixed 46-byte block
 * records. SetSchedule stores only a list of ScheduleBlocks, and it computes the header values
 * (block count and lowest WeeklyBlockID) from that list each time they are read. MapToStruct
 * writes the header and then each block's own bytes in list order. On receipt, a Response body is
 * read as a success flag and error code, while any other body is split after its header into
 * 46-byte chunks, each becoming a ScheduleBlocks. ScheduleBlocks converts between TimeSpan values
 * and the hour and minute bytes kept for each weekday and holiday slot.
 */
using FendaVik.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class SetSchedule : CommandBase
    {
        /// <summary>
        /// Request header, 3 bytes with Pack = 1: a count byte and a two-byte starting block ID.
        /// Size() reports this length, and XDeserialize uses the same 3 when skipping the header.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfBlocks;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 StartingBlock;
        }
        /// <summary>
        /// Reply body, 3 bytes: a one-byte flag (nonzero reads as true) and a two-byte error code.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ScheduleReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }
        /// <summary>
        /// The only stored request content; NumberOfBlocks and StartingBlock are derived from it on
        /// every read, so they always match the list.
        /// </summary>
        public List<ScheduleBlocks> ScheduleInformation { get; set; } = new List<ScheduleBlocks>();
        public SetSchedule() : base((Enums.CommandTypes)42357) { DataType = Enums.DataTypes.Request; }
        /// <summary>
        /// A body too short to parse leaves every property at its default.
        /// </summary>
        public SetSchedule(Byte[] data) : base(data) { XDeserialize(data.Skip(HeaderSize).ToArray()); }
        public Byte NumberOfBlocks => (byte)ScheduleInformation.Count();
        /// <summary>
        /// Lowest WeeklyBlockID in the list, or 0 when it is empty; blocks with IDs 7, 5 and 9 give
        /// StartingBlock 5 and NumberOfBlocks 3.
        /// </summary>
        public UInt16 StartingBlock => ScheduleInformation.Count() == 0 ? (UInt16)0 : ScheduleInformation.Min(s => s.WeeklyBlockID);
        public bool IsSuccess { get; set; }
        public UInt16 ErrorCode { get; set; }
        protected override byte[] MapToStruct()
        {
            // Only requests have a body; other types send a single zero byte.
            if (DataType == Enums.DataTypes.Request)
            {
                // Header first, then each block's 46 bytes in list order, which is not sorted by
                // WeeklyBlockID; two blocks give 3 + 2 × 46 = 95 bytes.
                var structure = new ScheduleConfigStruct {  NumberOfBlocks=this.NumberOfBlocks,StartingBlock=this.StartingBlock};
                var bytes = Serialize(structure, Marshal.SizeOf(structure));
                foreach (var s in ScheduleInformation)
                {
                    bytes = bytes.Concat(s.MapToStruct()).ToArray();
                }
                return bytes;
            }
            else
                return new byte[1];
        }
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // A Response holds only the reply fields; every other type is read as a header
                // plus block records.
                if(DataType==Enums.DataTypes.Response)
                {
                    var structure = new ScheduleReplyStruct();
                    var size = Marshal.SizeOf(structure);
                    // Fewer than 3 bytes returns false without touching IsSuccess or ErrorCode.
                    if (data.Length < size)
                        return false;
                    // Only the first 3 bytes are copied, so the block records and footer never
                    // reach Deserialize.
                    byte[] managedBytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        managedBytes[i] = data[i];
                    // Boxing lets the static Deserialize fill the struct through a ref object,
                    // which is then unboxed back.
                    object obj = structure;
                    Deserialize(ref managedBytes, managedBytes.Length, structure.GetType(), ref obj);
                    structure = (ScheduleReplyStruct)obj;
                    MapToAttributs(structure);
                    return true;
                }
                else
                {
                    // The parsed header goes to an empty MapToAttributs, so its count and starting
                    // block are not kept; the rebuilt list supplies those values instead.
                    var structure = new ScheduleConfigStruct();
                    var size = Marshal.SizeOf(structure);
                    if (data.Length < size)
                        return false;
                    byte[] managedBytes = new byte[size];
                    for (int i = 0; i < size; i++)
                        managedBytes[i] = data[i];
                    object obj = structure;
                    Deserialize(ref managedBytes, managedBytes.Length, structure.GetType(), ref obj);
                    structure = (ScheduleConfigStruct)obj;
                    MapToAttributs(structure);
                    // More than the 3 header bytes means block records follow.
                    if(data.Length>3) //if there are block's schedule information
                    {
                        // index is captured by the GroupBy key selector and rises by one per byte
                        // while ToArray enumerates, so bytes 0–45 get key 0, bytes 46–91 get key
                        // 1, and so on, cutting the run into 46-byte chunks.
                        var index = 0;
                        // The Take count subtracts the header size and the footer struct size from
                        // the body length. With 3 + 92 + footer bytes it takes 92 bytes and makes
                        // two chunks. A count of zero or less makes Take return nothing, so no
                        // blocks are added.
                        var blocks = data.Skip(3).Take(data.Count()-(size+Marshal.SizeOf(new MessageFooterStruct()))).GroupBy(s => index++ / ScheduleBlocks.Size()).Select(s=>s.ToArray()).ToArray();
                        foreach(var b in blocks)
                        {
                            // A final chunk shorter than 46 bytes still adds an entry, whose
                            // fields stay at their defaults because ScheduleBlocks does not parse
                            // short input.
                            ScheduleInformation.Add(new ScheduleBlocks(b));
                        }
                    }
                    return true;
                }
            }
            catch(Exception ex)
            {
                // Exceptions are written to the console and turned into false.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }
        /// <summary>
        /// Does nothing, because the header values are recomputed from ScheduleInformation rather
        /// than stored.
        /// </summary>
        private void MapToAttributs(ScheduleConfigStruct scheduleConfigStruct)
        {

        }
        private void MapToAttributs(ScheduleReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }
        /// <summary>
        /// Header length in bytes, 3, taken from the ScheduleConfigStruct layout.
        /// </summary>
        public static int Size()
        {
            var structure = new ScheduleConfigStruct();
            var size = Marshal.SizeOf(structure);
            return size;
        }
        public override string ToString()
        {
            var builder = new StringBuilder();
            // Request and NotSupported output starts with the DataType name; non-Response types
            // then show only the block count, not the block details.
            if (DataType == Enums.DataTypes.NotSupported || DataType == Enums.DataTypes.Request)
            {
                builder.AppendLine(this.DataType.ToString());
            }
            if (DataType == Enums.DataTypes.Response)
            {
                builder.AppendLine($"\t Is Success: {this.IsSuccess}");
                builder.AppendLine($"\t Error Code: {this.ErrorCode}");
            }
            else
            {
                builder.AppendLine($"\t Number of Blocks: {this.NumberOfBlocks}");
            }
            return builder.ToString();
        }
    }
    /// <summary>
    /// One 46-byte schedule block record: two IDs, a one-byte value, ten start/stop pairs (seven
    /// weekdays, then three holidays) and a reserved field.
    /// </summary>
    public class ScheduleBlocks
    {
        /// <summary>
        /// Field order is the wire order; with Pack = 1 the size is 1 + 2 + 1 + 10 × 4 + 2 = 46
        /// bytes, which Size() reports.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct BlockStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte ScheduleID;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 WeeklyBlockID;
            [MarshalAs(UnmanagedType.U1)]
            public byte FirstPersonInReaders;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte MondayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte TuesdayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte WednesdayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte ThursdayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte FridayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SaturdayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte SundayStopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday1StopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday2StopMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StartHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StartMinute;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StopHour;
            [MarshalAs(UnmanagedType.U1)]
            public byte Holiday3StopMinute;
            /// <summary>
            /// No property maps to this field, so it always goes out as 0 and is ignored on read.
            /// </summary>
            [MarshalAs(UnmanagedType.U2)]
            public ushort Reserved;
        }
        /// <summary>
        /// ScheduleID and WeeklyBlockID have private setters, so only the constructors or
        /// deserialization set them; every time starts at zero.
        /// </summary>
        public ScheduleBlocks(byte scheduleID,ushort weeklyBlockID) { ScheduleID = scheduleID; WeeklyBlockID = weeklyBlockID; }
        /// <summary>
        /// Parses the first 46 bytes of data; shorter input leaves every value at its default.
        /// </summary>
        public ScheduleBlocks(Byte[] data) { XDeserialize(data); }
        public Byte ScheduleID { get; private set; }
        public UInt16 WeeklyBlockID { get; private set; }
        public Byte FirstPersonInReaders { get; set; }
        /// <summary>
        /// Each day and holiday has a start and a stop time, and only their hour and minute parts
        /// travel on the wire.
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
        /// <summary>
        /// Record length, 46, which SetSchedule uses as the chunk size when splitting incoming
        /// blocks.
        /// </summary>
        public static int Size()
        {
            var structure = new BlockStruct();
            var size = Marshal.SizeOf(structure);
            return size;
        }
        /// <summary>
        /// Each TimeSpan contributes only its Hours and Minutes components, so days and seconds are
        /// dropped: 1.08:30:45 goes out as hour 8, minute 30.
        /// </summary>
        public byte[] MapToStruct()
        {
            var structure = new BlockStruct {ScheduleID=this.ScheduleID,WeeklyBlockID=this.WeeklyBlockID,FirstPersonInReaders= FirstPersonInReaders,
            MondayStartHour=(byte)MondayStart.Hours,MondayStartMinute=(byte)MondayStart.Minutes,MondayStopHour=(byte)MondayStop.Hours,MondayStopMinute=(byte)MondayStop.Minutes,
            TuesdayStartHour = (byte)TuesdayStart.Hours, TuesdayStartMinute = (byte)TuesdayStart.Minutes, TuesdayStopHour = (byte)TuesdayStop.Hours, TuesdayStopMinute = (byte)TuesdayStop.Minutes,
            WednesdayStartHour = (byte)WednesdayStart.Hours, WednesdayStartMinute = (byte)WednesdayStart.Minutes, WednesdayStopHour = (byte)WednesdayStop.Hours, WednesdayStopMinute = (byte)WednesdayStop.Minutes,
            ThursdayStartHour = (byte)ThursdayStart.Hours, ThursdayStartMinute = (byte)ThursdayStart.Minutes, ThursdayStopHour = (byte)ThursdayStop.Hours, ThursdayStopMinute = (byte)ThursdayStop.Minutes,
            FridayStartHour = (byte)FridayStart.Hours, FridayStartMinute = (byte)FridayStart.Minutes, FridayStopHour = (byte)FridayStop.Hours, FridayStopMinute = (byte)FridayStop.Minutes,
            SaturdayStartHour = (byte)SaturdayStart.Hours, SaturdayStartMinute = (byte)SaturdayStart.Minutes, SaturdayStopHour = (byte)SaturdayStop.Hours, SaturdayStopMinute = (byte)SaturdayStop.Minutes,
            SundayStartHour = (byte)SundayStart.Hours, SundayStartMinute = (byte)SundayStart.Minutes, SundayStopHour = (byte)SundayStop.Hours, SundayStopMinute = (byte)SundayStop.Minutes,
            Holiday1StartHour = (byte)Holiday1Start.Hours, Holiday1StartMinute = (byte)Holiday1Start.Minutes, Holiday1StopHour = (byte)Holiday1Stop.Hours, Holiday1StopMinute = (byte)Holiday1Stop.Minutes,
            Holiday2StartHour = (byte)Holiday2Start.Hours, Holiday2StartMinute = (byte)Holiday2Start.Minutes, Holiday2StopHour = (byte)Holiday2Stop.Hours, Holiday2StopMinute = (byte)Holiday2Stop.Minutes,
            Holiday3StartHour = (byte)Holiday3Start.Hours, Holiday3StartMinute = (byte)Holiday3Start.Minutes, Holiday3StopHour = (byte)Holiday3Stop.Hours, Holiday3StopMinute = (byte)Holiday3Stop.Minutes,
            };
            // Uses Utils.Serialize because this class does not derive from CommandBase.
            return Utils.Serialize(structure, Marshal.SizeOf(structure));
        }
        private bool XDeserialize(byte[] data)
        {
            try
            {
                var structure = new BlockStruct();
                var size = Marshal.SizeOf(structure);
                // Short input returns false before any property changes.
                if (data.Length < size)
                    return false;
                // Copies exactly one record, so any bytes after it are ignored.
                byte[] managedBytes = new byte[size];
                for (int i = 0; i < size; i++)
                    managedBytes[i] = data[i];
                object obj = structure;
                // Boxing lets the static CommandBase.Deserialize fill the struct through a ref
                // object.
                CommandBase.Deserialize(ref managedBytes, managedBytes.Length, structure.GetType(), ref obj);
                structure = (BlockStruct)obj;
                MapToAttributs(structure);
            }
            catch (Exception ex)
            {
                // Failures are written to the console and reported as false.
                Console.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        private void MapToAttributs(BlockStruct blockStruct)
        {
            ScheduleID = blockStruct.ScheduleID;
            FirstPersonInReaders = blockStruct.FirstPersonInReaders;
            WeeklyBlockID = blockStruct.WeeklyBlockID;
            // The TimeSpan constructor carries extra minutes into hours, so hour 8 with minute
            // byte 90 reads as 09:30:00 and would be sent back as hour 9, minute 30.
            MondayStart = new TimeSpan(blockStruct.MondayStartHour, blockStruct.MondayStartMinute, 0);
            MondayStop = new TimeSpan(blockStruct.MondayStopHour, blockStruct.MondayStopMinute, 0);
            TuesdayStart = new TimeSpan(blockStruct.TuesdayStartHour, blockStruct.TuesdayStartMinute, 0);
            TuesdayStop = new TimeSpan(blockStruct.TuesdayStopHour, blockStruct.TuesdayStopMinute, 0);
            WednesdayStart = new TimeSpan(blockStruct.WednesdayStartHour, blockStruct.WednesdayStartMinute, 0);
            WednesdayStop = new TimeSpan(blockStruct.WednesdayStopHour, blockStruct.WednesdayStopMinute, 0);
            ThursdayStart = new TimeSpan(blockStruct.ThursdayStartHour, blockStruct.ThursdayStartMinute, 0);
            ThursdayStop = new TimeSpan(blockStruct.ThursdayStopHour, blockStruct.ThursdayStopMinute, 0);
            FridayStart = new TimeSpan(blockStruct.FridayStartHour, blockStruct.FridayStartMinute, 0);
            FridayStop = new TimeSpan(blockStruct.FridayStopHour, blockStruct.FridayStopMinute, 0);
            SaturdayStart = new TimeSpan(blockStruct.SaturdayStartHour, blockStruct.SaturdayStartMinute, 0);
            SaturdayStop = new TimeSpan(blockStruct.SaturdayStopHour, blockStruct.SaturdayStopMinute, 0);
            SundayStart = new TimeSpan(blockStruct.SundayStartHour, blockStruct.SundayStartMinute, 0);
            SundayStop = new TimeSpan(blockStruct.SundayStopHour, blockStruct.SundayStopMinute, 0);
            Holiday1Start = new TimeSpan(blockStruct.Holiday1StartHour, blockStruct.Holiday1StartMinute, 0);
            Holiday1Stop = new TimeSpan(blockStruct.Holiday1StopHour, blockStruct.Holiday1StopMinute, 0);
            Holiday2Start = new TimeSpan(blockStruct.Holiday2StartHour, blockStruct.Holiday2StartMinute, 0);
            Holiday2Stop = new TimeSpan(blockStruct.Holiday2StopHour, blockStruct.Holiday2StopMinute, 0);
            Holiday3Start = new TimeSpan(blockStruct.Holiday3StartHour, blockStruct.Holiday3StartMinute, 0);
            Holiday3Stop = new TimeSpan(blockStruct.Holiday3StopHour, blockStruct.Holiday3StopMinute, 0);
        }
        /// <summary>
        /// Times print in TimeSpan's default form, such as 08:30:00; Reserved is not shown.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();
            builder.AppendLine($"\t Schedule #{ScheduleID}");
            builder.AppendLine($"\t Block #{WeeklyBlockID}");
            builder.AppendLine($"\t First Person In Readers: {FirstPersonInReaders}");
            builder.AppendLine("\t Monday Start: "+MondayStart.ToString());
            builder.AppendLine("\t Monday Stop: " + MondayStop.ToString());
            builder.AppendLine("\t Tuesday Start: "+TuesdayStart.ToString());
            builder.AppendLine("\t Tuesday Stop: " + TuesdayStop.ToString());
            builder.AppendLine("\t Wednesday Start: "+WednesdayStart.ToString());
            builder.AppendLine("\t Wednesday Stop: " + WednesdayStop.ToString());
            builder.AppendLine("\t Thursday Start: "+ThursdayStart.ToString());
            builder.AppendLine("\t Thursday Stop: " + ThursdayStop.ToString());
            builder.AppendLine("\t Friday Start: "+FridayStart.ToString());
            builder.AppendLine("\t Friday Stop: " + FridayStop.ToString());
            builder.AppendLine("\t Saturday Start: "+SaturdayStart.ToString());
            builder.AppendLine("\t Saturday Stop: " + SaturdayStop.ToString());
            builder.AppendLine("\t Sunday Start: "+SundayStart.ToString());
            builder.AppendLine("\t Sunday Stop: " + SundayStop.ToString());

            builder.AppendLine("\t Holiday1 Start: "+Holiday1Start.ToString());
            builder.AppendLine("\t Holiday1 Stop: " + Holiday1Stop.ToString());
            builder.AppendLine("\t Holiday2 Start: "+Holiday2Start.ToString());
            builder.AppendLine("\t Holiday2 Stop: " + Holiday2Stop.ToString());
            builder.AppendLine("\t Holiday3 Start: "+Holiday3Start.ToString());
            builder.AppendLine("\t Holiday3 Stop: " + Holiday3Stop.ToString());
            return builder.ToString();
        }
    }
}
