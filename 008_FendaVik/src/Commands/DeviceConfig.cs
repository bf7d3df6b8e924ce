using FendaVik.Enums;
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace FendaVik.Commands
{
    /// <summary>
    /// Class DeviceConfig.
    /// </summary>
    public class DeviceConfig 
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DeviceConfig"/> class.
        /// </summary>
        public DeviceConfig()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DeviceConfig"/> class.
        /// </summary>
        /// <param name="data">The data.</param>
        public DeviceConfig(byte[] data)
        {
            XDeserialize(data);
        }

        #region Properties

        /// <summary>
        /// Gets or sets the controller address.
        /// </summary>
        /// <value>The controller address.</value>
        public int ControllerAddress { get; set; }

        /// <summary>
        /// Device config Id
        /// </summary>
        public int DeviceRecId { get; set; }

        /// <summary>
        /// Device name
        /// </summary>
        public string DeviceName { get; set; }

        /// <summary>
        /// Server Recid
        /// </summary>
        public int ServerID { get; set; }

        /// <summary>
        /// Getter Setter MaintanaceMode
        /// </summary>
        public bool MaintanaceMode { get; set; }

        /// <summary>
        /// Getter Setter OperationMode
        /// </summary>
        public OperationModes OperationMode { get; set; }

        /// <summary>
        /// Getter Setter BiometricType
        /// </summary>
        public byte BiometricType { get; set; }

        /// <summary>
        /// Getter Setter Handheld
        /// </summary>
        public byte Handheld { get; set; }

        /// <summary>
        /// Getter Setter FireActive
        /// </summary>
        public bool FireActive { get; set; }

        /// <summary>
        /// Getter Setter TamperActive
        /// </summary>
        public bool TamperActive { get; set; }

        /// <summary>
        /// Getter Setter CommunicationProtocol
        /// </summary>
        public CommunicationProtocols CommunicationProtocol { get; set; }

        /// <summary>
        /// Getter Setter WeigandOutFormat
        /// </summary>
        public byte WeigandOutFormat { get; set; }

        /// <summary>
        /// Getter Setter Encryption
        /// </summary>
        public bool Encryption { get; set; }

        /// <summary>
        /// Getter Setter ActiveDoors
        /// </summary>
        public byte ActiveDoors { get; set; }

        /// <summary>
        /// Getter Setter NumberOfDoors
        /// </summary>
        public byte NumberOfDoors { get; set; }

        #endregion //Properties

        /// <summary>
        /// To Get the Size of structure array required to create byte array
        /// </summary>
        /// <returns>size in int</returns>
        public static int Size()
        {
            DeviceConfigStruct deviceConfigStruct = new DeviceConfigStruct();
            return Marshal.SizeOf(deviceConfigStruct);
        }

        /// <summary>
        /// Maps to struct.
        /// </summary>
        /// <returns>byte[].</returns>
        protected byte[] MapToStruct()
        {
            return new byte[0];
        }

        /// <summary>
        /// Deserialise the device config data.
        /// </summary>
        /// <param name="data">The byte array of data</param>
        /// <returns>Status of operation.</returns>
        private bool XDeserialize(byte[] data)
        {
            try
            {
                DeviceConfigStruct deviceConfigStruct = new DeviceConfigStruct();
                int size = Marshal.SizeOf(deviceConfigStruct);

                if (data.Length < size)
                    return false;

                byte[] buffer = new byte[size];
                for (int index = 0; index < size; ++index)
                    buffer[index] = data[index];

                object obj = deviceConfigStruct;
                CommandBase.Deserialize(ref buffer, buffer.Length, obj.GetType(), ref obj);
                deviceConfigStruct = (DeviceConfigStruct)obj;

                MapToAttributs(deviceConfigStruct);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Map the struct data to attributes
        /// </summary>
        /// <param name="deviceConfigStruct">struct</param>
        private void MapToAttributs(DeviceConfigStruct deviceConfigStruct)
        {
            ControllerAddress = BitConverter.ToInt32(deviceConfigStruct.ControllerAddress, 0);
            DeviceRecId = BitConverter.ToInt32(deviceConfigStruct.DeviceRecId, 0);
            DeviceName = Encoding.ASCII.GetString(deviceConfigStruct.DeviceName).TrimEnd('\0');
            ServerID = BitConverter.ToInt32(deviceConfigStruct.ServerID, 0);
            MaintanaceMode = deviceConfigStruct.MaintanaceMode;
            OperationMode = (OperationModes)deviceConfigStruct.OperationMode;
            BiometricType = deviceConfigStruct.BiometricType;
            Handheld = deviceConfigStruct.Handheld;
            FireActive = deviceConfigStruct.FireActive;
            TamperActive = deviceConfigStruct.TamperActive;
            CommunicationProtocol = (CommunicationProtocols)deviceConfigStruct.CommunicationProtocol;
            WeigandOutFormat = deviceConfigStruct.WeigandOutFormat;
            Encryption = deviceConfigStruct.Encryption;
            ActiveDoors = deviceConfigStruct.ActiveDoors;
            NumberOfDoors = deviceConfigStruct.NumberOfDoors;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        struct DeviceConfigStruct
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] ControllerAddress;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] DeviceRecId;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public byte[] DeviceName;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] ServerID;

            [MarshalAs(UnmanagedType.U1)]
            public bool MaintanaceMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte OperationMode;

            [MarshalAs(UnmanagedType.U1)]
            public byte BiometricType;

            [MarshalAs(UnmanagedType.U1)]
            public byte Handheld;

            [MarshalAs(UnmanagedType.U1)]
            public bool FireActive;

            [MarshalAs(UnmanagedType.U1)]
            public bool TamperActive;

            [MarshalAs(UnmanagedType.U1)]
            public byte CommunicationProtocol;

            [MarshalAs(UnmanagedType.U1)]
            public byte WeigandOutFormat;

            [MarshalAs(UnmanagedType.U1)]
            public bool Encryption;

            [MarshalAs(UnmanagedType.U1)]
            public byte ActiveDoors;

            [MarshalAs(UnmanagedType.U1)]
            public byte NumberOfDoors;
        }

        public override string ToString()
        {
            StringBuilder message = new StringBuilder();

            message.AppendLine(string.Format("\t {0}: {1}", "Controller Address", ControllerAddress));
            message.AppendLine(string.Format("\t {0}: {1}", "Device Name", DeviceName));
            message.AppendLine(string.Format("\t {0}: {1}", "Number Of Doors", NumberOfDoors));
            message.AppendLine(string.Format("\t {0}: {1}", "Active Of Doors", ActiveDoors));
            return message.ToString();
        }
    }
}
