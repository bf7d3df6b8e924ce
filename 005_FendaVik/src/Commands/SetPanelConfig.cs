namespace FendaVik.Commands
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Text;

    using FendaVik.Enums;

    /// <summary>
    /// Sets the Panel Config.
    /// </summary>
    public class SetPanelConfig : CommandBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SetPanelConfig"/> class.
        /// </summary>
        public SetPanelConfig()
           : base(CommandTypes.SetPanelConfig)
        {
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SetPanelConfig"/> class.
        /// </summary>
        /// <param name="data">The data passed from the panel.</param>
        public SetPanelConfig(byte[] data)
          : base(data)
        {
            this.XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets the Name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the power failure delay.
        /// </summary>
        public byte PowerFailureDelay { get; set; }

        /// <summary>
        /// Gets or sets the power failure output.
        /// </summary>
        public byte PowerFailureOutput { get; set; }

        /// <summary>
        /// Gets or sets the invalid credential output.
        /// </summary>
        public byte InvalidCredentialOutput { get; set; }

        /// <summary>
        /// Gets or sets the keypad duress output.
        /// </summary>
        public byte KeypadDuressOutput { get; set; }

        /// <summary>
        /// Gets or sets the supervision mode.
        /// </summary>
        public SupervisionMode SupervisonMode { get; set; }

        /// <summary>
        /// Gets or sets the reader formats.
        /// </summary>
        public WeigandFormats ReaderFormat { get; set; }

        /// <summary>
        /// Gets or sets the anti pass back mode.
        /// </summary>
        public AntiPassBackModes AntiPassbackMode { get; set; }

        /// <summary>
        /// Gets or sets the anti pass back executive group begin.
        /// </summary>
        public byte AntiPassbackExecutiveGroupBegin { get; set; }

        /// <summary>
        /// Gets or sets the anti pass back executive group end.
        /// </summary>
        public byte AntiPassbackExecutiveGroupEnd { get; set; }

        /// <summary>
        /// Gets or sets the anti pass back timed.
        /// </summary>
        public byte AntiPassbackTimed { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [card countdown].
        /// </summary>
        public bool CardCountdown { get; set; }

        /// <summary>
        /// Gets or sets a value whether [lockdown led].
        /// </summary>
        public bool LockdownLED { get; set; }

        /// <summary>
        /// Gets or sets a value whether [reader led flip].
        /// </summary>
        public bool ReaderLEDFlip { get; set; }

        /// <summary>
        /// Gets or sets a value whether [extended entry relay].
        /// </summary>
        public bool ExtendedEntryRelay { get; set; }

        /// <summary>
        /// Gets or sets a value whether [card lockout skip].
        /// </summary>
        public bool CardLockoutSkip { get; set; }

        /// <summary>
        /// Gets or sets a value whether [IOCB polling].
        /// </summary>
        public bool IOCBPolling { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is success.
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Gets or sets the error code.
        /// </summary>
        public ushort ErrorCode { get; set; }

        /// <summary>
        /// Maps to struct.
        /// </summary>
        /// <returns> The bytes from the struct.</returns>
        protected override byte[] MapToStruct()
        {
            if (this.DataType == DataTypes.Request)
            {

                var readers = this.ReaderFlagToValueConverter(this.ReaderFormat);

                var request = new PanelConfigStruct
                {
                    Name = this.Name.Length <= 32 ? Encoding.ASCII.GetBytes(this.Name.PadRight(32, ' ')) : Encoding.ASCII.GetBytes(this.Name.Substring(0, 32)),
                    PowerFailureDelay = this.PowerFailureDelay,
                    PowerFailureOutput = this.PowerFailureOutput,
                    InvalidCredentialOutput = this.InvalidCredentialOutput,
                    KeypadDuressOutput = this.KeypadDuressOutput,
                    SupervisonMode = (byte)this.SupervisonMode,
                    ReaderFormat1 = (byte)readers[0],
                    ReaderFormat2 = (byte)readers[1],
                    ReaderFormat3 = (byte)readers[2],
                    ReaderFormat4 = (byte)readers[3],
                    AntiPassbackMode = (byte)this.AntiPassbackMode,
                    AntiPassbackExecutiveGroupBegin = this.AntiPassbackExecutiveGroupBegin,
                    AntiPassbackExecutiveGroupEnd = this.AntiPassbackExecutiveGroupEnd,
                    AntiPassbackTimed = this.AntiPassbackTimed,
                    CardCountdown = Convert.ToByte(this.CardCountdown),
                    LockdownLED = Convert.ToByte(this.LockdownLED),
                    ReaderLEDFlip = Convert.ToByte(this.ReaderLEDFlip),
                    ExtendedEntryRelay = Convert.ToByte(this.ExtendedEntryRelay),
                    CardLockoutSkip = Convert.ToByte(this.CardLockoutSkip),
                    IOCBPolling = Convert.ToByte(this.IOCBPolling),
                };

                return this.Serialize(request, Marshal.SizeOf(request));
            }

            return new byte[1];
        }

        /// <summary>
        /// Deserializes the specified data.
        /// </summary>
        /// <param name="data">The byte data.</param>
        /// <returns>
        /// Whether the data could be deserialized.
        /// </returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (this.DataType == DataTypes.Response)
                {
                    var resultStruct = new PanelConfigReplyStruct();
                    int size = Marshal.SizeOf(resultStruct);

                    if (data.Length < size)
                    {
                        return false;
                    }

                    byte[] newData = new byte[size];
                    for (int i = 0; i < size; i++)
                    {
                        newData[i] = data[i];
                    }

                    object temp = resultStruct;
                    Deserialize(ref newData, newData.Length, resultStruct.GetType(), ref temp);
                    resultStruct = (PanelConfigReplyStruct)temp;

                    this.MapToAttributs(resultStruct);
                    return true;
                }
            }
            catch (System.Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Maps to attributs.
        /// </summary>
        /// <param name="replyStruct">The reply struct.</param>
        private void MapToAttributs(PanelConfigReplyStruct replyStruct)
        {
            this.IsSuccess = replyStruct.IsSuccess;
            this.ErrorCode = replyStruct.ErrorCode;
        }

        /// <summary>
        /// To string.
        /// </summary>
        /// <returns>The text of the command.</returns>
        public override string ToString()
        {
            var strBuilder = new StringBuilder();

            if (this.DataType == DataTypes.NotSupported || this.DataType == DataTypes.Request)
            {
                strBuilder.AppendLine(this.DataType.ToString());
            }

            if (this.DataType == DataTypes.Response)
            {
                strBuilder.AppendLine($"\t {nameof(this.IsSuccess)}: {this.IsSuccess}");
                strBuilder.AppendLine($"\t {$"Error Code"}: {this.ErrorCode}");
            }
            else
            {
                strBuilder.AppendLine($"\t {nameof(this.Name)}: {this.Name}");
            }

            return strBuilder.ToString();
        }

        private List<ReaderValues> ReaderFlagToValueConverter(WeigandFormats readerFormats)
        {
            List<ReaderValues> returnList = new List<ReaderValues>();

            foreach (WeigandFormats flag in Enum.GetValues(typeof(WeigandFormats)).Cast<WeigandFormats>())
            {
                if (flag != 0 && readerFormats.HasFlag(flag))
                {
                    switch (flag)
                    {
                        case WeigandFormats.Standard26Bit:
                            returnList.Add(ReaderValues.Standard26Bit);
                            break;
                        case WeigandFormats.HIDH10304:
                            returnList.Add(ReaderValues.HIDH10304);
                            break;
                        case WeigandFormats.HIDH10302:
                            returnList.Add(ReaderValues.HIDH10302);
                            break;
                        case WeigandFormats.Valvivio36Bit:
                            returnList.Add(ReaderValues.Valvivio36Bit);
                            break;
                        case WeigandFormats.MIFARECSN32Bit:
                            returnList.Add(ReaderValues.MIFARECSN32Bit);
                            break;
                        case WeigandFormats.MIFAREReverseCSN32Bit:
                            returnList.Add(ReaderValues.MIFAREReverseCSN32Bit);
                            break;
                        case WeigandFormats.MIFARECSN40Bit:
                            returnList.Add(ReaderValues.MIFARECSN40Bit);
                            break;
                        case WeigandFormats.MIFAREReverseCSN40Bit:
                            returnList.Add(ReaderValues.MIFAREReverseCSN40Bit);
                            break;
                        case WeigandFormats.Corporate100035Bit:
                            returnList.Add(ReaderValues.Corporate100035Bit);
                            break;
                        case WeigandFormats.Corporate100048Bit:
                            returnList.Add(ReaderValues.Corporate100048Bit);
                            break;
                        case WeigandFormats.University100056Bit:
                            returnList.Add(ReaderValues.University100056Bit);
                            break;
                        case WeigandFormats.PassthroughLargeCardFormat26To48Bit:
                            returnList.Add(ReaderValues.PassthroughLargeCardFormat26To48Bit);
                            break;
                        case WeigandFormats.PassthroughLargeCardFormat26To48BitWithFirstAndLastParityBitsDropped:
                            returnList.Add(ReaderValues.PassthroughLargeCardFormat26To48BitWithFirstAndLastParityBitsDropped);
                            break;
                        case WeigandFormats.SYMELORIntegratedMode17Bytes:
                            returnList.Add(ReaderValues.SYMELORIntegratedMode17Bytes);
                            break;
                        default:
                            break;
                    }
                }
            }

            while (returnList.Count() < 4)
            {
                returnList.Add(ReaderValues.Disabled);
            }

            return returnList.Take(4).ToList();
        }

        private enum ReaderValues : byte
        {
            Disabled = 0,

            Standard26Bit = 1,

            HIDH10304 = 2,

            HIDH10302 = 3,

            Valvivio36Bit = 4,

            MIFARECSN32Bit = 5,

            MIFAREReverseCSN32Bit = 6,

            MIFARECSN40Bit = 7,

            MIFAREReverseCSN40Bit = 8,

            Corporate100035Bit = 9,

            Corporate100048Bit = 10,

            University100056Bit = 11,

            PassthroughLargeCardFormat26To48Bit = 12,

            PassthroughLargeCardFormat26To48BitWithFirstAndLastParityBitsDropped = 13,

            SYMELORIntegratedMode17Bytes = 14,
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct PanelConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct PanelConfigStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] Name;

            [MarshalAs(UnmanagedType.U1)]
            public byte PowerFailureDelay;

            [MarshalAs(UnmanagedType.U1)]
            public byte PowerFailureOutput;

            [MarshalAs(UnmanagedType.U1)]
            public byte InvalidCredentialOutput;

            [MarshalAs(UnmanagedType.U1)]
            public byte KeypadDuressOutput;

            [MarshalAs(UnmanagedType.U1)]
            public byte SupervisonMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderFormat1;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderFormat2;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderFormat3;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderFormat4;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassbackMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassbackExecutiveGroupBegin;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassbackExecutiveGroupEnd;

            [MarshalAs(UnmanagedType.U1)]
            public byte AntiPassbackTimed;

            [MarshalAs(UnmanagedType.U1)]
            public byte CardCountdown;

            [MarshalAs(UnmanagedType.U1)]
            public byte LockdownLED;

            [MarshalAs(UnmanagedType.U1)]
            public byte ReaderLEDFlip;

            [MarshalAs(UnmanagedType.U1)]
            public byte ExtendedEntryRelay;

            [MarshalAs(UnmanagedType.U1)]
            public byte CardLockoutSkip;

            [MarshalAs(UnmanagedType.U1)]
            public byte IOCBPolling;
        }
    }
}
