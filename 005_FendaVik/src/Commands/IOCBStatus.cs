/*
 * Reads the on, auto and alarm state of 16 inputs and 16 outputs of an IOCB board. A request is a
 * single zero byte. The reply is a packed 70-byte StatusStruct with 16-bit state masks and
 * per-port auto and manual byte tables. Both constructors first create sixteen IOCBState entries
 * per list, numbered 1 to 16, because MapToAttributs only updates existing entries, using Number -
 * 1 as bit and table index. Decoding happens only when DataType is Response.
 */
using FendaVik.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    public class IOCBStatus : CommandBase
    {
        #region Init

        /// <summary>
        /// Creates command in request mode
        /// </summary>
        public IOCBStatus()
            : base(CommandTypes.IOCBStatus)
        {
            DataType = DataTypes.Request;
            // Builds port slots 1 to 16; a request never decodes anything, so their flags stay
            // false.
            for (byte index = 1; index <= 16; index++)
            {
                InputStates.Add(new IOCBState(index));
                OutputStates.Add(new IOCBState(index));
            }
        }

        /// <summary>
        /// Creates command by deserializing the given data
        /// </summary>
        /// <param name="data">Byte array to deserialize the command from</param>
        public IOCBStatus(byte[] data) : base(data)
        {
            // The slots must exist before XDeserialize, because MapToAttributs walks these lists
            // rather than adding to them; a failed decode leaves every flag false.
            for (byte index = 1; index <= 16; index++)
            {
                InputStates.Add(new IOCBState(index));
                OutputStates.Add(new IOCBState(index));
            }
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }
        #endregion

        #region Properties

        /// <summary>
        /// List of the input states of the controller
        /// </summary>
        public List<IOCBState> InputStates { get; private set; } = new List<IOCBState>();
        /// <summary>
        /// Numbered like InputStates and filled from the output half of the reply.
        /// </summary>
        public List<IOCBState> OutputStates { get; private set; } = new List<IOCBState>();

        #endregion

        #region Serialization
        /// <summary>
        /// The request payload is one zero byte; other types serialize a default-valued
        /// StatusStruct.
        /// </summary>
        protected override byte[] MapToStruct()
        {
            if (DataType == DataTypes.Request)
                return new byte[1];
            
            StatusStruct statusStructure = new StatusStruct();
            return Serialize(statusStructure, Marshal.SizeOf(statusStructure));
        }

        /// <summary>
        /// Returns false without reading for any type other than Response, and for data shorter
        /// than the 70-byte struct. Extra bytes are ignored.
        /// </summary>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                if (DataType != DataTypes.Response)
                    return false;

                StatusStruct structureObject = new StatusStruct();
                int size = Marshal.SizeOf(structureObject);
                if (data.Length < size)
                    return false;
                byte[] bytes = new byte[size];
                for (int i = 0; i < size; i++)
                    bytes[i] = data[i];

                object obj = structureObject;
                Deserialize(ref bytes, bytes.Length, structureObject.GetType(), ref obj);

                structureObject = (StatusStruct)obj;
                MapToAttributs(structureObject);
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Port n uses bit n-1 of a mask and entry n-1 of each 16-byte table.
        /// </summary>
        private void MapToAttributs(StatusStruct statusStruct)
        {
            //Input
            foreach (IOCBState inputstate in InputStates)
            {
                int portIndex = inputstate.Number - 1;

                // An input alarm is set when its bit is 1: InputState 0x0005 flags inputs 1 and 3.
                inputstate.Alarm = (statusStruct.InputState & (1 << portIndex)) != 0;
                // A manual byte of 0xFF or 0x80 means manual control, with 0x80 meaning on. Any
                // other manual value means auto, where an auto byte of 0x00 means on.
                if(statusStruct.InputManual[portIndex] == 0xFF || statusStruct.InputManual[portIndex] == 0x80)
                {
                    inputstate.Auto = false;
                    inputstate.On = statusStruct.InputManual[portIndex] == 0x80;
                }
                else
                {
                    inputstate.Auto = true;
                    inputstate.On = statusStruct.InputAuto[portIndex] == 0x00;
                }
            }
            
            //Output
            foreach (IOCBState outputstate in OutputStates)
            {
                int portIndex = outputstate.Number - 1;

                // Outputs use the opposite sense: Alarm is set when the bit is 0, so OutputState
                // 0x0005 flags every output except 1 and 3.
                outputstate.Alarm = (statusStruct.OutputState & (1 << portIndex)) == 0;
                // Uses the same manual test as for inputs, but here 0xFF means on in both the
                // manual and the auto table.
                if (statusStruct.OutputManual[portIndex] == 0xFF || statusStruct.OutputManual[portIndex] == 0x80)
                {
                    outputstate.Auto = false;
                    outputstate.On = statusStruct.OutputManual[portIndex] == 0xFF;
                }
                else
                {
                    outputstate.Auto = true;
                    outputstate.On = statusStruct.OutputAuto[portIndex] == 0xFF;
                }
            }
            
        }

        #endregion

        /// <summary>
        /// A Response lists each port's On as "Armed" and Auto as the status reason; Alarm is not
        /// printed. Other types print only the DataType.
        /// </summary>
        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            if (DataType == DataTypes.Response)
            {
                foreach (var iInput in InputStates)
                {
                    stringBuilder.AppendLine(String.Format("IOCB Input #{0} Armed: {1} \t Auto Armed Status Reason: {2} ", iInput.Number, iInput.On.ToString(), iInput.Auto.ToString()));
                }
                foreach (var iOutput in OutputStates)
                {
                    stringBuilder.AppendLine(String.Format("IOCB Output #{0} Armed: {1} \t Auto Armed Status Reason: {2} ", iOutput.Number, iOutput.On.ToString(), iOutput.Auto.ToString()));
                }
            }
            else
                stringBuilder.AppendLine("\t DataType: " + DataType.ToString());

            return stringBuilder.ToString();
        }
        #region Structs
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct StatusStruct
        {
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 InputState;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 SupervisoryInputState;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] InputAuto;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] InputManual;
            [MarshalAs(UnmanagedType.U2)]
            public UInt16 OutputState;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] OutputManual;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] OutputAuto;
        }
        #endregion
    }
    /// <summary>
    /// One port slot. Number is fixed at construction, and IOCBStatus.MapToAttributs writes the
    /// three flags.
    /// </summary>
    public class IOCBState
    {
        public IOCBState(byte number)
        {
            this.Number = number;
        }
        public byte Number { get; private set; }
        public bool On { get; set; }
        public bool Auto { get; set; }
        public bool Alarm { get; set; }
    }
}
