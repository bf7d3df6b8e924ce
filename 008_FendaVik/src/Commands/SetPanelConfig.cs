/*
 * Serializes the panel configuration request and parses its reply. For a request, a 32-byte ASCII
 * name, the single-byte settings, four reader-format slots and the anti-passback values are packed
 * into a 47-byte struct for Serialize. The four slots come from ReaderFlagToValueConverter, which
 * turns the flags set in ReaderFormat into ReaderValues codes. For a received message, the header
 * is skipped and, when DataType is Response, the first three bytes fill IsSuccess and ErrorCode.
 * DataType selects the branch in MapToStruct, XDeserialize and ToString.
 */
using FendaVik.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class For Set Panel Configuration
    /// </summary>
    public class SetPanelConfig : CommandBase
    {
        /// <summary>
        /// The request command code
        /// </summary>
        const CommandTypes CommandCode = CommandTypes.SET_PANELNAME;


        #region De Struct

        /// <summary>
        /// Struct For Reply Data
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct PanelConfigReplyStruct
        {
            /// <summary>
            /// Pack = 1 keeps the reply at three bytes: a one-byte flag, then a two-byte error
            /// code.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Boolean IsSuccess;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 ErrorCode;
        }

        /// <summary>
        /// struct For Configuring Panel 
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct PanelConfigStruct
        {
            /// <summary>
            /// The name occupies exactly 32 inline bytes. The whole body is 32 + 9 single bytes + 1
            /// + 2 + 2 + 1 = 47 bytes.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public Byte[] Name;
            [MarshalAs(UnmanagedType.U1)]
            public Byte PowerFailureDelay;
            [MarshalAs(UnmanagedType.U1)]
            public Byte PowerFailureOutput;
            [MarshalAs(UnmanagedType.U1)]
            public Byte InvalidCredentialOutput;
            [MarshalAs(UnmanagedType.U1)]
            public Byte KeypadDuressOutput;
            [MarshalAs(UnmanagedType.U1)]
            public Byte SupervisonMode;
            /// <summary>
            /// The four ReaderFormat bytes are filled in order from the converter's list, so an
            /// unused slot carries 0.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            public Byte ReaderFormat1;
            [MarshalAs(UnmanagedType.U1)]
            public Byte ReaderFormat2;
            [MarshalAs(UnmanagedType.U1)]
            public Byte ReaderFormat3;
            [MarshalAs(UnmanagedType.U1)]
            public Byte ReaderFormat4;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AntiPassbackMode;
            /// <summary>
            /// The two Int16 group bounds are marshalled as two-byte unsigned fields.
            /// </summary>
            [MarshalAs(UnmanagedType.U2)]
            public Int16 AntiPassbackExecutiveGroupBegin;
            [MarshalAs(UnmanagedType.U2)]
            public Int16 AntiPassbackExecutiveGroupEnd;
            [MarshalAs(UnmanagedType.U1)]
            public Byte AntiPassbackTimed;
        }

        /// <summary>
        /// These byte codes are what go into the ReaderFormat slots. Members run 0 for Disabled
        /// through 15 for KABAUID by implicit numbering, and a member is only reached when its name
        /// matches a WeigandFormats name.
        /// </summary>
        private enum ReaderValues : byte
        {
            Disabled,
            Standard26Bit,
            Bit32,
            Bit34,
            Keyscan36Bit,
            Bit50,
            Bit178,
            Corporate100035Bit,
            Corporate100048Bit,
            LargeCardDecimal,
            LargeCardHEX,
            HIDH10302,
            HIDH10304,
            OEM20Bit,
            OEM24Bit,
            KABAUID,
            /// <summary>
            /// Custom breaks the implicit sequence with an explicit code of 80.
            /// </summary>
            Custom = 80
        }

        #endregion

        public SetPanelConfig() : base(CommandCode)
        {
            DataType = DataTypes.Request;
        }

        /// <summary>
        /// The header is skipped before parsing. The bool result is not read, so a failed parse
        /// leaves IsSuccess false and ErrorCode 0.
        /// </summary>
        public SetPanelConfig(byte[] data) : base(data)
        {
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties

        /// <summary>
        /// Marshal- 32 Byte Array
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte PowerFailureDelay { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte PowerFailureOutput { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte InvalidCredentialOutput { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte KeypadDuressOutput { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public SupervisionMode SupervisonMode { get; set; }

        /// <summary>
        /// Marshal- 4 Byte Array
        /// </summary>
        public WeigandFormats ReaderFormat { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AntiPassbackMode { get; set; }

        /// <summary>
        /// Marshal- Int16
        /// </summary>
        public Int16 AntiPassbackExecutiveGroupBegin { get; set; }

        /// <summary>
        /// Marshal- Int16
        /// </summary>
        public Int16 AntiPassbackExecutiveGroupEnd { get; set; }

        /// <summary>
        /// Marshal- Byte
        /// </summary>
        public Byte AntiPassbackTimed { get; set; }


        /// <summary>
        /// marshal UInt8 k # 1Byte
        /// </summary>
        public Boolean IsSuccess { get; set; }
        /// <summary>
        /// marshal UInt16 k # 2Byte
        /// </summary>
        public UInt16 ErrorCode { get; set; }

        #endregion

        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
            {
                // The converter always returns exactly four entries, so indexes 0 to 3 below are
                // in range.
                var refl = ReaderFlagToValueConverter(ReaderFormat);
                // Name is space-padded or cut to 32 characters before ASCII encoding. For example,
                // a 40-character name keeps only its first 32. A null Name throws at its Length
                // check.
                var cmdData = new PanelConfigStruct()
                {
                    Name = Name.Length <= 32 ? Encoding.ASCII.GetBytes(Name.PadRight(32, ' ')) : Encoding.ASCII.GetBytes(Name.Substring(0, 32)),
                    PowerFailureDelay = PowerFailureDelay,
                    PowerFailureOutput = PowerFailureOutput,
                    InvalidCredentialOutput = InvalidCredentialOutput,
                    KeypadDuressOutput = KeypadDuressOutput,
                    SupervisonMode = (byte)SupervisonMode,
                    ReaderFormat1 = (byte)refl[0],
                    ReaderFormat2 = (byte)refl[1],
                    ReaderFormat3 = (byte)refl[2],
                    ReaderFormat4 = (byte)refl[3],
                    AntiPassbackMode = AntiPassbackMode,
                    AntiPassbackExecutiveGroupBegin = AntiPassbackExecutiveGroupBegin,
                    AntiPassbackExecutiveGroupEnd = AntiPassbackExecutiveGroupEnd,
                    AntiPassbackTimed = AntiPassbackTimed
                };
                return Serialize(cmdData, Marshal.SizeOf(cmdData));
            }
            // Non-request objects produce one zero byte instead of the 47-byte struct.
            return new byte[1];
        }

        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType == DataTypes.Response)
                {
                    var obj = new PanelConfigReplyStruct();

                    var objSize = Marshal.SizeOf(obj);
                    // Fewer than three bytes after the header returns false and leaves the reply
                    // properties unchanged; extra bytes are not read.
                    if (data.Length < objSize)
                        return false;

                    byte[] dataArray = new byte[objSize];
                    for (int i = 0; i < objSize; i++)
                    {
                        dataArray[i] = data[i];
                    }

                    // Boxing lets Deserialize return the filled struct through ref, and it is
                    // unboxed on the next step.
                    var retStruct = (object)obj;
                    Deserialize(ref dataArray, dataArray.Length, obj.GetType(), ref retStruct);

                    obj = (PanelConfigReplyStruct)retStruct;

                    MapToAttributs(obj);

                    return true;
                }

                else return true;
            }
            catch (Exception ex)
            {
                // Exceptions during parsing are printed and turned into false rather than thrown
                // from the constructor.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        private void MapToAttributs(PanelConfigReplyStruct replyStruct)
        {
            IsSuccess = replyStruct.IsSuccess;
            ErrorCode = replyStruct.ErrorCode;
        }

        public override string ToString()
        {
            var display = new StringBuilder();

            // NotSupported and Request print the DataType name and then Name; Response prints only
            // IsSuccess and the error code.
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
                display.AppendLine(DataType.ToString());
            if (DataType == DataTypes.Response)
            {
                display.AppendLine($"\t {nameof(IsSuccess)}: {IsSuccess}");
                display.AppendLine($"\t Error Code: {ErrorCode}");
            }
            else
            {
                display.AppendLine($"\t {nameof(Name)}: {Name}");
            }

            return display.ToString();
        }

        /// <summary>
        /// Maps each flag set in readerFormats to the ReaderValues member of the same name,
        /// ignoring case. Flags whose names have no matching member are dropped. The result is
        /// padded or trimmed to exactly four entries.
        /// </summary>
        private List<ReaderValues> ReaderFlagToValueConverter(WeigandFormats readerFormats)
        {
            var lst = new List<ReaderValues>();

            // Enum.GetValues returns members sorted by value, so the slots fill in ascending flag
            // order; the zero member is skipped because every value has it as a flag.
            foreach (var format in Enum.GetValues(typeof(WeigandFormats)).Cast<WeigandFormats>())
            {
                if (format != 0 && readerFormats.HasFlag(format))
                {
                    var value = ReaderValues.Disabled;
                    // A flag name with no ReaderValues counterpart fails the parse and is left
                    // out. For example, if only two set flags match, slots 1 and 2 get them and
                    // slots 3 and 4 become Disabled.
                    if (Enum.TryParse(format.ToString(), true, out value))
                    {
                        lst.Add(value);
                    }
                }
            }

            // Fill remaining entries with 0
            while (lst.Count < 4)
            {
                lst.Add((ReaderValues)0);
            }

            // More than four matching flags are cut to the first four in value order.
            return lst.Take(4).ToList();
        }
    }
}
