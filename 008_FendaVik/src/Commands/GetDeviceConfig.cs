/*
 * Builds the request that asks a device for its configuration, and parses the reply into device
 * properties plus a list of doors, each with its readers. The reply payload begins after the first
 * HeaderSize bytes. It is a 55-byte device record, then one 63-byte DoorConfig record for each set
 * bit in ActiveDoors. Each door record is followed at once by its NoOfReaders ReaderConfig
 * records. XDeserialize walks this layout with a running offset and hands each slice to DoorConfig
 * or ReaderConfig, so their Size methods must match the record lengths on the wire.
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
    /// Class GetDeviceConfig.
    /// </summary>
    public class GetDeviceConfig : CommandBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="GetDeviceConfig"/> class.
        /// </summary>
        public GetDeviceConfig() : base(CommandTypes.GetDeviceConfig)
        {
            // A new instance built in code is marked as an outgoing request. ToString then prints
            // only the data type.
            DataType = DataTypes.Request;
        }
        /// <summary>
        /// Deserialise the command
        /// </summary>
        /// <param name="data">Byte data from listening tcp connection</param>
        public GetDeviceConfig(byte[] data) : base(data)
        {
            // The header bytes are skipped so that XDeserialize sees the device record at offset
            // 0. Its result is dropped, so a short payload leaves the properties at their
            // defaults.
            XDeserialize(data.Skip(HeaderSize).ToArray());
        }

        #region Properties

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
        public bool Handheld { get; set; }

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
        public WeigandFormats WeigandOutFormat { get; set; }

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
        /// Gets the door configurations
        /// </summary>
        /// <value>The door configurations.</value>
        public List<DoorConfig> doorConfigs { get; private set; }

        /// <summary>
        /// Maps to struct.
        /// </summary>
        /// <returns>byte[].</returns>
        protected override byte[] MapToStruct()
        {
            // The request body is a single zero byte.
            return new byte[1];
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
                // With Pack = 1 the device record is 4 + 4 + 32 + 4 + 11 one-byte fields = 55
                // bytes. This is also where the first door record starts.
                int size = Marshal.SizeOf(deviceConfigStruct);

                if (data.Length < size)
                    return false;

                // Only the device record is copied for unpacking. The door and reader records are
                // read later from the full data array.
                byte[] buffer = new byte[size];
                for (int index = 0; index < size; ++index)
                    buffer[index] = data[index];

                object obj = deviceConfigStruct;
                Deserialize(ref buffer, buffer.Length, obj.GetType(), ref obj);
                deviceConfigStruct = (DeviceConfigStruct)obj;

                MapToAttributs(deviceConfigStruct);

                // Record lengths come from the other classes, so a layout change there moves every
                // offset computed below.
                int doorsize = DoorConfig.Size();
                int readersize = ReaderConfig.Size();
                // The number of door records equals the number of set bits in ActiveDoors, not
                // NumberOfDoors. For example, ActiveDoors = 5 gives binary "101", which is two
                // door records.
                int counter = Convert
                       .ToString(ActiveDoors, 2)
                       .ToCharArray()
                       .Count(c => c == '1');

                // The running offset starts right after the 55-byte device record. Each door and
                // each reader advances it by its own size.
                int dindex = size;
                if (counter > 0)
                {
                    // The list is created only when at least one bit is set. With ActiveDoors = 0,
                    // doorConfigs stays null.
                    doorConfigs = new List<DoorConfig>();
                    for (int done = 0; done < counter; done++)
                    {
                        byte[] doorbytedata = new byte[doorsize];
                        // If the data ends before a full record, Array.Copy throws. The catch
                        // below then returns false, and doors already added stay in doorConfigs.
                        Array.Copy(data, dindex, doorbytedata, 0, doorsize);
                        var doorconfig = new DoorConfig(doorbytedata);
                        dindex = dindex + doorsize;
                        // The reader count comes from the door record just parsed, so reader
                        // records are read only after their door. Zero readers means the next door
                        // starts right away.
                        for (int rdone = 0; rdone < doorconfig.NoOfReaders; rdone++)
                        {
                            byte[] readerbytedata = new byte[readersize];
                            Array.Copy(data, dindex, readerbytedata, 0, readersize);
                            // Each reader goes into the door's own list, which its constructor
                            // made ready.
                            doorconfig.readerConfigs.Add(new ReaderConfig(readerbytedata));
                            dindex = dindex + readersize;
                        }
                        doorConfigs.Add(doorconfig);
                    }

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// ControllerAddress is unpacked with the struct but not copied into any property here. The
        /// other four-byte fields are read as integers in the machine's byte order.
        /// </summary>
        private void MapToAttributs(DeviceConfigStruct deviceConfigStruct)
        {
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
            // The raw byte is cast to WeigandFormats with no range check, so an unnamed value is
            // kept as is.
            WeigandOutFormat = (WeigandFormats)deviceConfigStruct.WeigandOutFormat;
            Encryption = deviceConfigStruct.Encryption;
            ActiveDoors = deviceConfigStruct.ActiveDoors;
            NumberOfDoors = deviceConfigStruct.NumberOfDoors;
        }

          /// <summary>
          /// The field order is the device record's byte layout, with no alignment gaps.
          /// ControllerAddress fills bytes 0–3 and DeviceRecId bytes 4–7.
          /// </summary>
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
            public bool Handheld;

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

            // A request, or an unsupported type, prints only its data type. Anything else is
            // treated as a parsed reply and lists the device fields.
            if (DataType == DataTypes.NotSupported || DataType == DataTypes.Request)
            {
                message.AppendLine(DataType.ToString());
            }
            else
            {
                message.AppendLine(string.Format("\t {0}: {1}", "Controller Address", ControllerAddress));
                message.AppendLine(string.Format("\t {0}: {1}", "Device Name", DeviceName));
                message.AppendLine(string.Format("\t {0}: {1}", "Number Of Doors", NumberOfDoors));
                message.AppendLine(string.Format("\t {0}: {1}", "Active Of Doors", ActiveDoors));
            }

            return message.ToString();
        }
    }
}
