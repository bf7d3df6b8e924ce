namespace FendaVik.Commands
{
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Text;

    using FendaVik.Enums;

    /// <summary>
    /// Sets the IOCB Input Config.
    /// </summary>
    public class SetIOCBInputConfig : CommandBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SetIOCBInputConfig"/> class.
        /// </summary>
        public SetIOCBInputConfig()
           : base(CommandTypes.SetIOCBInputConfig)
        {
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SetIOCBInputConfig"/> class.
        /// </summary>
        /// <param name="data">The data passed from the panel.</param>
        public SetIOCBInputConfig(byte[] data)
          : base(data)
        {
            this.XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        /// <summary>
        /// Gets or sets the Number.
        /// </summary>
        public byte Number { get; set; }

        /// <summary>
        /// Gets or sets the Name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the timer.
        /// </summary>
        public uint Timer { get; set; }

        /// <summary>
        /// Gets or sets the operation.
        /// </summary>
        public IOCBOperators Operation { get; set; }

        /// <summary>
        /// Gets or sets the secondary input.
        /// </summary>
        public byte SecondaryInput { get; set; }

        /// <summary>
        /// Gets or sets the output.
        /// </summary>
        public byte Output { get; set; }

        /// <summary>
        /// Gets or sets the mode.
        /// </summary>
        public IOCBRuleMode Mode { get; set; }

        /// <summary>
        /// Gets or sets the assigned schedule.
        /// </summary>
        public byte AssignedSchedule { get; set; }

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
                var request = new IOCBInputConfigStruct
                {
                    Number = this.Number,
                    Name = this.Name.Length <= 15 ? Encoding.ASCII.GetBytes(this.Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(this.Name.Substring(0, 15)),
                    Timer = this.Timer * 100,
                    Operation = (byte)this.Operation,
                    SecondaryInput = this.SecondaryInput,
                    Output = this.Output,
                    Mode = (byte)this.Mode,
                    AssignedSchedule = this.AssignedSchedule,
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
                    var resultStruct = new IOCBInputConfigReplyStruct();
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
                    resultStruct = (IOCBInputConfigReplyStruct)temp;
                    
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
        private void MapToAttributs(IOCBInputConfigReplyStruct replyStruct)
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
                strBuilder.AppendLine($"\t Is Success: {this.IsSuccess}");
                strBuilder.AppendLine($"\t Error Code: {this.ErrorCode}");
            }
            else
            {
                strBuilder.AppendLine($"\t Number: {this.Number}");
                strBuilder.AppendLine($"\t Name: {this.Name}");
            }

            return strBuilder.ToString();
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBInputConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct IOCBInputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public byte[] Name;

            [MarshalAs(UnmanagedType.U4)]
            public uint Timer;

            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedSchedule;

            [MarshalAs(UnmanagedType.U1)]
            public byte Output;

            [MarshalAs(UnmanagedType.U1)]
            public byte SecondaryInput;

            [MarshalAs(UnmanagedType.U1)]
            public byte Operation;

            [MarshalAs(UnmanagedType.U1)]
            public byte Mode;
        }
    }
}
