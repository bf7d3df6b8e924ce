/*
 * Converts one door's configuration between a packed 63-byte record and typed properties, and
 * carries that door's reader configurations in a list. Reading runs from the byte constructor to
 * XDeserialize, which copies the first 63 bytes, has CommandBase.Deserialize fill a
 * DoorConfigStruct and then MapToAttributs copy it into the properties. Reader records are not
 * parsed here; a caller adds them to readerConfigs. Writing runs through MapToStruct, which packs
 * the properties and appends each reader's own bytes. Size gives a caller the record length so it
 * can step through a buffer that holds several doors.
 */
using FendaVik.Enums;
using FendaVik.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class DoorConfig.
    /// </summary>
    public class DoorConfig
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DoorConfig" /> class.
        /// </summary> 
        public DoorConfig()
        {
            // The list is created here so that MapToStruct can loop over it and callers can add
            // readers without a null check. An empty list adds no reader bytes.
            readerConfigs = new List<ReaderConfig>();
        }

        /// <summary>
        /// Deserialise the command
        /// </summary>
        /// <param name="data">Byte data from listening tcp connection</param>
        public DoorConfig(byte[] data)
        {
            // The list must exist before and after XDeserialize, because XDeserialize does not
            // fill it. GetDeviceConfig adds parsed readers to it once this constructor returns.
            readerConfigs = new List<ReaderConfig>();
            // The bool result is dropped. Data shorter than 63 bytes, or a failed unpack, leaves
            // every property at its default value and DoorName null.
            XDeserialize(data);
        }

        #region Properties

        /// <summary>
        /// Getter Setter DoorNumber
        /// </summary>
        public byte DoorNumber { get; set; }

        /// <summary>
        /// Getter Setter DoorRecId
        /// </summary>
        public int DoorRecId { get; set; }

        /// <summary>
        /// Getter Setter DoorName
        /// </summary>
        public string DoorName { get; set; }

        /// <summary>
        /// Getter Setter DoorOpenTime
        /// </summary>
        public int DoorOpenTime { get; set; }

        /// <summary>
        /// Getter Setter OpenFeedbackDelay
        /// </summary>
        public int OpenFeedbackDelay { get; set; }

        /// <summary>
        /// Getter Setter DoorLeftOpenDelay
        /// </summary>
        public int DoorLeftOpenDelay { get; set; }

        /// <summary>
        /// Getter Setter DoorFeedbackActive
        /// </summary>
        public bool DoorFeedbackActive { get; set; }

        /// <summary>
        /// Getter Setter DoorTxn
        /// </summary>
        public bool DoorTxn { get; set; }

        /// <summary>
        /// Getter Setter DoorMode
        /// </summary>
        public DoorModes DoorMode { get; set; }

        /// <summary>
        /// Getter Setter AntiPassBack
        /// </summary>
        public AntiPassBackModes AntiPassBack { get; set; }

        /// <summary>
        /// Getter Setter AntiPassBackAction
        /// </summary>
        public AntiPassBackActions AntiPassBackAction { get; set; }

        /// <summary>
        /// Getter Setter EgressInstalled
        /// </summary>
        public bool EgressInstalled { get; set; }

        /// <summary>
        /// Getter Setter EgressOutMode
        /// </summary>
        public bool EgressOutMode { get; set; }

        /// <summary>
        /// Getter Setter AuthenticationMode
        /// </summary>
        public AuthenticationModes AuthenticationMode { get; set; }

        /// <summary>
        /// Getter Setter IsTimeZoneActive
        /// </summary>
        public bool IsTimeZoneActive { get; set; }

        /// <summary>
        /// Getter Setter IsTwoManRuleEnabled
        /// </summary>
        public bool IsTwoManRuleEnabled { get; set; }

        /// <summary>
        /// Getter Setter TwoManRuleId1
        /// </summary>
        public bool TwoManRuleId1 { get; set; }

        /// <summary>
        /// Getter Setter TwoManRuleId2
        /// </summary>
        public bool TwoManRuleId2 { get; set; }

        /// <summary>
        /// Getter Setter Duress
        /// </summary>
        public bool Duress { get; set; }

        /// <summary>
        /// Getter Setter NumberOfReader
        /// </summary>
        public byte NoOfReaders { get; set; }

        /// <summary>
        /// Gets or sets the Reader Config
        /// </summary>
        /// <value>The Reader Config</value>
        public List<ReaderConfig> readerConfigs { get; private set; }

        #endregion //Properties

        /// <summary>
        /// To Get the Size of structure array required to create byte array
        /// </summary>
        /// <returns>size in int</returns>
        public static int Size()
        {
            // Returns the packed length of one door record without its readers. With Pack = 1
            // there is no padding: 1 + 4 + 32 + 3×4 + 14 one-byte fields = 63.
            DoorConfigStruct docs = new DoorConfigStruct();
            return Marshal.SizeOf(docs);
        }

        /// <summary>
        /// Maps to struct.
        /// </summary>
        /// <returns>byte[].</returns>
        public byte[] MapToStruct()
        {
            // DoorName must not be null, because PadRight is called on it. Shorter names are
            // padded with spaces to 32 characters. For example, "Gate" becomes 4 letters plus 28
            // spaces, which is 32 ASCII bytes for the ByValArray field. Each enum is narrowed to
            // one byte.
            DoorConfigStruct doorConfigStruct = new DoorConfigStruct
            {
                DoorNumber = DoorNumber,
                DoorRecId = DoorRecId,
                DoorName = Encoding.ASCII.GetBytes(DoorName.PadRight(32, ' ')),
                DoorOpenTime = DoorOpenTime,
                OpenFeedbackDelay = OpenFeedbackDelay,
                DoorLeftOpenDelay = DoorLeftOpenDelay,
                DoorFeedbackActive = DoorFeedbackActive,
                DoorTxn = DoorTxn,
                DoorMode = (byte)DoorMode,
                AntiPassBack = (byte)AntiPassBack,
                AntiPassBackAction = (byte)AntiPassBackAction,
                EgressInstalled = EgressInstalled,
                EgressOutMode = EgressOutMode,
                AuthenticationMode = (byte)AuthenticationMode,
                IsTimeZoneActive = IsTimeZoneActive,
                IsTwoManRuleEnabled = IsTwoManRuleEnabled,
                TwoManRuleId1 = TwoManRuleId1,
                TwoManRuleId2 = TwoManRuleId2,
                Duress = Duress,
                NoOfReaders = NoOfReaders
            };

            // The 63-byte door block comes first, so a parser can read it at a fixed length before
            // any reader data.
            var mainPacket = Utils.Serialize(doorConfigStruct, Marshal.SizeOf(doorConfigStruct));
            // Readers are appended in list order. NoOfReaders is taken from the property, not from
            // readerConfigs.Count. A caller must keep the two equal so a parser reading
            // NoOfReaders records finds exactly this many.
            foreach (ReaderConfig rc in this.readerConfigs)
            {
                // Concat followed by ToArray builds a new array on each pass. The result therefore
                // grows by one reader record per loop.
                mainPacket = mainPacket.Concat(rc.MapToStruct()).ToArray();
            }

            return mainPacket;
        }

        /// <summary>
        /// Deserialise the door config data.
        /// </summary>
        /// <param name="data">The byte array of data</param>
        /// <returns>Status of operation.</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                // The empty struct is used only to measure the record size and as the target type
                // for unpacking.
                DoorConfigStruct doorConfigStruct = new DoorConfigStruct();
                int size = Marshal.SizeOf(doorConfigStruct);

                // A buffer shorter than one door record is rejected before any copy. The
                // properties keep their default values.
                if (data.Length < size)
                    return false;

                // Only the first 63 bytes are kept. Reader bytes that may follow in the same array
                // are ignored here.
                byte[] buffer = new byte[size];
                for (int index = 0; index < size; ++index)
                    buffer[index] = data[index];

                // The struct is boxed so that the ref object parameter can hand back the unpacked
                // value, which is then unboxed below.
                object obj = doorConfigStruct;
                CommandBase.Deserialize(ref buffer, buffer.Length, obj.GetType(), ref obj);
                doorConfigStruct = (DoorConfigStruct)obj;

                MapToAttributs(doorConfigStruct);
            }
            catch (Exception ex)
            {
                // Any exception is written to the console and turned into a false result instead
                // of reaching the constructor's caller.
                Console.WriteLine(ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Copies the unpacked struct into the public properties one to one. Each enum cast keeps
        /// the raw byte even if it matches no named member, so an unknown mode byte of 9 becomes a
        /// DoorModes value of 9.
        /// </summary>
        private void MapToAttributs(DoorConfigStruct doorConfigStruct)
        {
            DoorNumber = doorConfigStruct.DoorNumber;
            DoorRecId = doorConfigStruct.DoorRecId;
            // No trimming is done. Spaces added by MapToStruct, or any trailing bytes the device
            // sends, stay part of DoorName.
            DoorName = Encoding.ASCII.GetString(doorConfigStruct.DoorName);
            DoorOpenTime = doorConfigStruct.DoorOpenTime;
            OpenFeedbackDelay = doorConfigStruct.OpenFeedbackDelay;
            DoorLeftOpenDelay = doorConfigStruct.DoorLeftOpenDelay;
            DoorFeedbackActive = doorConfigStruct.DoorFeedbackActive;
            DoorTxn = doorConfigStruct.DoorTxn;
            DoorMode = (DoorModes)doorConfigStruct.DoorMode;
            AntiPassBack = (AntiPassBackModes)doorConfigStruct.AntiPassBack;
            AntiPassBackAction = (AntiPassBackActions)doorConfigStruct.AntiPassBackAction;
            EgressInstalled = doorConfigStruct.EgressInstalled;
            EgressOutMode = doorConfigStruct.EgressOutMode;
            AuthenticationMode = (AuthenticationModes)doorConfigStruct.AuthenticationMode;
            IsTimeZoneActive = doorConfigStruct.IsTimeZoneActive;
            IsTwoManRuleEnabled = doorConfigStruct.IsTwoManRuleEnabled;
            TwoManRuleId1 = doorConfigStruct.TwoManRuleId1;
            TwoManRuleId2 = doorConfigStruct.TwoManRuleId2;
            Duress = doorConfigStruct.Duress;
            NoOfReaders = doorConfigStruct.NoOfReaders;
        }

        /// <summary>
        /// Field order here is the byte order of the record. Pack = 1 stops the marshaller from
        /// inserting alignment bytes, so DoorRecId starts at offset 1 and DoorName at offset 5.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct DoorConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte DoorNumber;

            /// <summary>
            /// The four-byte integers are read and written in the machine's byte order by the
            /// marshaller.
            /// </summary>
            [MarshalAs(UnmanagedType.U4)]
            public int DoorRecId;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] DoorName;

            [MarshalAs(UnmanagedType.U4)]
            public int DoorOpenTime;

            [MarshalAs(UnmanagedType.U4)]
            public int OpenFeedbackDelay;

            [MarshalAs(UnmanagedType.U4)]
            public int DoorLeftOpenDelay;

            [MarshalAs(UnmanagedType.U1)]
            public bool DoorFeedbackActive;

            [MarshalAs(UnmanagedType.U1)]
            public bool DoorTxn;

            [MarshalAs(UnmanagedType.U1)]
            public byte DoorMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassBack;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassBackAction;

            [MarshalAs(UnmanagedType.U1)]
            public bool EgressInstalled;

            [MarshalAs(UnmanagedType.U1)]
            public bool EgressOutMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte AuthenticationMode;

            [MarshalAs(UnmanagedType.U1)]
            public bool IsTimeZoneActive;

            [MarshalAs(UnmanagedType.U1)]
            public bool IsTwoManRuleEnabled;

            [MarshalAs(UnmanagedType.U1)]
            public bool TwoManRuleId1;

            [MarshalAs(UnmanagedType.U1)]
            public bool TwoManRuleId2;

            [MarshalAs(UnmanagedType.U1)]
            public bool Duress;

            /// <summary>
            /// The last byte of the record tells a parser how many ReaderConfig records follow this
            /// door in the stream.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public byte NoOfReaders;
        }

        /// <summary>
        /// Gives a short summary with only the number, the name and the reader count, each on its
        /// own tab-indented line.
        /// </summary>
        public override string ToString()
        {
            StringBuilder message = new StringBuilder();

            message.AppendLine(string.Format("\t {0}: {1}", "Door Number", DoorNumber));            
            message.AppendLine(string.Format("\t {0}: {1}", "Door Name", DoorName));
            message.AppendLine(string.Format("\t {0}: {1}", "Number Of Reader", NoOfReaders));
            return message.ToString();
        }
    }
}
