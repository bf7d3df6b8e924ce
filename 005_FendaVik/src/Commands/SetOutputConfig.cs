namespace FendaVik.Commands
{
    using System;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Text;

    using FendaVik.Enums;

    /// <summary>
    /// Sets the Output Config.
    /// </summary>
    public class SetOutputConfig : CommandBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SetOutputConfig"/> class.
        /// </summary>
        public SetOutputConfig()
           : base(CommandTypes.SetOutputConfig)
        {
            this.DataType = DataTypes.Request;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SetOutputConfig"/> class.
        /// </summary>
        /// <param name="data">The data passed from the panel.</param>
        public SetOutputConfig(byte[] data)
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
        /// Gets or sets the assigned schedule.
        /// </summary>
        public byte AssignedSchedule { get; set; }

        /// <summary>
        /// Gets or sets the door forced open.
        /// </summary>
        public byte DoorForcedOpen { get; set; }

        /// <summary>
        /// Gets or sets the door held open.
        /// </summary>
        public byte DoorHeldOpen { get; set; }

        /// <summary>
        /// Gets or sets the the assigned inputs.
        /// </summary>
        public byte AssignedInputs { get; set; }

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
                var requestStruct = new OutputConfigStruct
                {
                    Number = this.Number,
                    Name = this.Name.Length <= 15 ? Encoding.ASCII.GetBytes(this.Name.PadRight(15, ' ')) : Encoding.ASCII.GetBytes(this.Name.Substring(0, 15)),
                    AssignedSchedule = this.AssignedSchedule,
                    DoorForcedOpen = this.DoorForcedOpen,
                    DoorHeldOpen = this.DoorHeldOpen,
                    AssignedInputs = this.AssignedInputs
                };

                return this.Serialize(requestStruct, Marshal.SizeOf(requestStruct));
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
                    var resultStruct = new OutputConfigReplyStruct();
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
                    resultStruct = (OutputConfigReplyStruct)temp;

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
        private void MapToAttributs(OutputConfigReplyStruct replyStruct)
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
                strBuilder.AppendLine($"\t Assigned Schedule: {this.AssignedSchedule}");
                strBuilder.AppendLine($"\t Door Forced Open: {this.DoorForcedOpen}");
                strBuilder.AppendLine($"\t Door Held Open: {this.DoorHeldOpen}");
                strBuilder.AppendLine($"\t Assigned Inputs: {this.AssignedInputs}");
            }

            return strBuilder.ToString();
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputConfigReplyStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public bool IsSuccess;

            [MarshalAs(UnmanagedType.U2)]
            public ushort ErrorCode;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct OutputConfigStruct
        {
            [MarshalAs(UnmanagedType.U1)]
            public byte Number;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            public byte[] Name;

            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedSchedule;

            [MarshalAs(UnmanagedType.U1)]
            public byte DoorForcedOpen;

            [MarshalAs(UnmanagedType.U1)]
            public byte DoorHeldOpen;

            [MarshalAs(UnmanagedType.U1)]
            public byte AssignedInputs;
        }
    }
}
