/*
 * Checks the FendaVik command classes against byte frames built by hand. DeviceFrame assembles a
 * controller frame without using the library, and Addressed fills in the header fields that frame
 * uses. Each test either compares Serialize output with a DeviceFrame or feeds a frame to
 * CommandBase.Deserialize and reads the typed result. Payload cuts a frame back to its payload so
 * that field offsets can be checked. Deserialize is expected to throw on a bad checksum, to give
 * null for frames it can't type, and to choose the command class from the command code.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;
using FendaVik.Commands;
using FendaVik.Enums;
using Xunit;

namespace FendaVik.Tests
{
    public class FrameTests
    {
        // A frame as a controller sends it: SOP, length, data type, command (big-endian), V4 header, payload, checksum, EOP.
        private static byte[] DeviceFrame(DataTypes dataType, CommandTypes command, params byte[] payload)
        {
            // 0xAA opens the frame and 0xA0 closes it.
            var frame = new List<byte> { 0xAA };
            // The length counts the whole frame less the SOP byte and the two length bytes: 24
            // header bytes, the payload, 4 checksum bytes and EOP, minus 3. A 1-byte payload gives
            // 27 in a 30-byte frame. BitConverter writes it in host byte order.
            frame.AddRange(BitConverter.GetBytes((ushort)(24 + payload.Length + 5 - 3)));
            // After the data type and the big-endian command come the device type, two fixed bytes
            // and sequence ID 7, the value Addressed sets.
            frame.AddRange(new byte[] { (byte)dataType, (byte)((ushort)command >> 8), (byte)command, (byte)DeviceTypes.V4, 0x02, 0x00, 7 });
            // The MAC 00-11-22-33-44-55, IPv4 loopback and controller address 1 as four
            // little-endian bytes, matching what Addressed sets.
            frame.AddRange(new byte[] { 0x00, 0x11, 0x22, 0x33, 0x44, 0x55, 127, 0, 0, 1, 1, 0, 0, 0 });
            frame.AddRange(payload);
            // Each byte adds its XOR with the byte before it, the first byte XOR-ing with 0, over
            // SOP through payload. For example, bytes 0xAA, 0x1B give 0xAA + (0xAA ^ 0x1B) = 0xAA
            // + 0xB1 = 0x15B.
            int checksum = 0, previous = 0;
            foreach (byte value in frame)
            {
                checksum += previous ^ value;
                previous = value;
            }
            // The checksum goes out as four bytes in host byte order.
            frame.AddRange(BitConverter.GetBytes(checksum));
            frame.Add(0xA0);
            return frame.ToArray();
        }

        private static T Addressed<T>(T command) where T : CommandBase
        {
            // Sets exactly the header values DeviceFrame writes, so a serialized request can equal
            // a hand-built frame byte for byte.
            command.SequenceID = 7;
            command.MAC = PhysicalAddress.Parse("00-11-22-33-44-55");
            command.IP = IPAddress.Loopback;
            command.ControllerAddress = 1;
            return command;
        }

        /// <summary>
        /// Skips the 24-byte header and drops the trailing four checksum bytes and EOP.
        /// </summary>
        private static byte[] Payload(byte[] frame) => frame.Skip(24).Take(frame.Length - 29).ToArray();

        [Fact]
        public void BuildsADoorControlRequestFrame()
        {
            var request = Addressed(new DoorControl { Door1Action = DoorActions.Open, Door1Seconds = 5 });

            // Door1Action goes in the first payload byte and Door1Seconds 5 in the fifth; the rest
            // of the 12-byte payload is zero.
            Assert.Equal(DeviceFrame(DataTypes.Request, CommandTypes.DoorOpenClose, 3, 0, 0, 0, 5, 0, 0, 0, 0, 0, 0, 0), request.Serialize());
        }

        [Fact]
        public void ParsesADoorControlReplyFrame()
        {
            // A response frame with payload byte 1 must parse as a successful DoorControl, with
            // the header fields read back as written.
            var reply = Assert.IsType<DoorControl>(CommandBase.Deserialize(DeviceFrame(DataTypes.Response, CommandTypes.DoorOpenClose, 1)));

            Assert.True(reply.IsSuccess);
            Assert.Equal(DataTypes.Response, reply.DataType);
            Assert.Equal(7, reply.SequenceID);
            Assert.Equal("001122334455", reply.MAC.ToString());
            Assert.Equal(IPAddress.Loopback, reply.IP);
            Assert.Equal(1u, reply.ControllerAddress);
        }

        [Theory]
        [InlineData(24)] // payload byte
        [InlineData(25)] // checksum byte
        public void RefusesAReplyWithABadChecksum(int corruptedIndex)
        {
            var frame = DeviceFrame(DataTypes.Response, CommandTypes.DoorOpenClose, 1);
            // With a 1-byte payload, index 24 is that payload byte and index 25 is the first
            // checksum byte. Flipping one bit in either makes the stored and recomputed checksums
            // differ.
            frame[corruptedIndex] ^= 0x01;

            Assert.Throws<ValidationException>(() => CommandBase.Deserialize(frame));
        }

        [Theory]
        [InlineData((int)CommandTypes.DoorOpenClose, 23)] // shorter than the header
        [InlineData(0x1234, 30)] // unknown command
        [InlineData((int)CommandTypes.ExtendedStatus, 30)] // ExtendedStatus is not parsed
        public void GivesNullForAFrameItCannotType(int command, int length)
        {
            // Truncating to 23 bytes leaves less than the 24-byte header, while 30 bytes is the
            // whole frame with its 1-byte payload.
            var frame = DeviceFrame(DataTypes.Response, (CommandTypes)command, 1).Take(length).ToArray();

            Assert.Null(CommandBase.Deserialize(frame));
        }

        [Fact]
        public void RefusesToReadAHeaderFromTooFewBytes()
        {
            // Assert.Throws matches the exact type, so the constructor must throw System.Exception
            // itself, not a subclass.
            Assert.Throws<Exception>(() => new Heartbeat(new byte[23]));
        }

        [Theory]
        [InlineData(typeof(ResetAntiPassback), 0xA530)]
        [InlineData(typeof(IOCBInputControl), 0xDA08)]
        [InlineData(typeof(IOCBOutputControl), 0xDA0B)]
        [InlineData(typeof(IOCBStatus), 0x5A03)]
        [InlineData(typeof(InputControl), 0xDA07)]
        [InlineData(typeof(OutputControl), 0xDA0A)]
        [InlineData(typeof(FileTransferProtocol), 0xFAFA)]
        [InlineData(typeof(FormatTxn), 0xFDFD)]
        [InlineData(typeof(SetCredentials), 0xA5CD)]
        [InlineData(typeof(GetDeviceKey), 0xE99E)]
        [InlineData(typeof(GetNetworkConfig), 0xD9EC)]
        [InlineData(typeof(GetTransaction), 0xED9D)]
        public void RequestsCarryTheirCommandCodeAndParseBackToTheirClass(Type type, int command)
        {
            // Each class serializes with default field values. Frame bytes 4 and 5 hold the
            // command code high byte first, after SOP, length and data type.
            byte[] frame = Addressed((CommandBase)Activator.CreateInstance(type)).Serialize();

            Assert.Equal(new[] { (byte)(command >> 8), (byte)command }, frame.Skip(4).Take(2));
            Assert.IsType(type, CommandBase.Deserialize(frame));
        }

        [Theory]
        [InlineData(WeigandFormats.Valvivio36Bit, new byte[] { 4, 0, 0, 0 })]
        [InlineData(WeigandFormats.Standard26Bit | WeigandFormats.MIFARECSN40Bit | WeigandFormats.SYMELORIntegratedMode17Bytes, new byte[] { 1, 7, 14, 0 })]
        public void PanelConfigSendsReaderCodesForTheFormatFlags(WeigandFormats formats, byte[] readerCodes)
        {
            // The reader codes sit at payload offsets 37 to 40, one per set format flag, with
            // unused slots left at 0.
            byte[] payload = Payload(Addressed(new SetPanelConfig { Name = "Panel", ReaderFormat = formats }).Serialize());

            Assert.Equal(readerCodes, payload.Skip(37).Take(4));
        }

        [Fact]
        public void ParsesAHeartbeat()
        {
            // The payload is 103 bytes: device time in seconds at offset 0, the user count at 20
            // and the ASCII admin message at 71, with the rest left zero.
            var payload = new byte[103];
            BitConverter.GetBytes(1797120000u).CopyTo(payload, 0);
            BitConverter.GetBytes(250u).CopyTo(payload, 20);
            Encoding.ASCII.GetBytes("Door 1 held").CopyTo(payload, 71);

            var heartbeat = Assert.IsType<Heartbeat>(CommandBase.Deserialize(DeviceFrame(DataTypes.Request, CommandTypes.Heartbeat, payload)));

            Assert.Equal(new DateTime(2026, 12, 13), heartbeat.DeviceDateTime);
            Assert.Equal(250u, heartbeat.TotalUsers);
            // The message field keeps its zero padding, so the parsed string still carries NUL
            // characters after the text.
            Assert.StartsWith("Door 1 held\0", heartbeat.AdminMessage);
        }

        [Fact]
        public void ParsesATransactionUploadAndAcknowledgesIt()
        {
            // One count byte is followed by a single 117-byte record; each offset below is "1 +" a
            // position within that record.
            var payload = new byte[1 + 117];
            payload[0] = 1;
            // The upload's SerialNumber is taken from record offset 1.
            BitConverter.GetBytes(0x01020304u).CopyTo(payload, 1 + 1);
            payload[1 + 62] = 0x99;
            // Code 132 at offset 82 must map to TransactionTypes.LockdownEnabled; the card number
            // sits at 62, the time at 86 and the door at 109.
            BitConverter.GetBytes((ushort)132).CopyTo(payload, 1 + 82);
            BitConverter.GetBytes(1797120000u).CopyTo(payload, 1 + 86);
            payload[1 + 109] = 2;

            var upload = Assert.IsType<TransactionPackage>(CommandBase.Deserialize(DeviceFrame(DataTypes.Request, CommandTypes.TransactionPackage, payload)));
            var transaction = Assert.Single(upload.Transactions);
            Assert.Equal(TransactionTypes.LockdownEnabled, transaction.TransactionCode);
            Assert.Equal(0x99, transaction.CardNumber[0]);
            Assert.Equal(new DateTime(2026, 12, 13), transaction.TransactionDateTime);
            Assert.Equal(2, transaction.DoorNumber);
            Assert.Equal(0x01020304u, upload.SerialNumber);

            // An acknowledgement built from the count and serial number serializes as a Response
            // frame. Its payload is 1 followed by the serial little-endian (4, 3, 2, 1), and it
            // parses back to the same serial.
            byte[] ack = Addressed(new TransactionPackage { NumberOfTransactions = upload.NumberOfTransactions, SerialNumber = upload.SerialNumber }).Serialize();
            Assert.Equal(DeviceFrame(DataTypes.Response, CommandTypes.TransactionPackage, 1, 4, 3, 2, 1), ack);
            Assert.Equal(0x01020304u, Assert.IsType<TransactionPackage>(CommandBase.Deserialize(ack)).SerialNumber);
        }

        [Theory]
        [InlineData(typeof(SetDeviceKey))]
        [InlineData(typeof(SetNetworkConfig))]
        [InlineData(typeof(SetHoliday))]
        [InlineData(typeof(SetInputConfig))]
        public void ParsesTheAcknowledgementOfASetCommand(Type type)
        {
            var command = Activator.CreateInstance(type) as CommandBase;
            // The payload 1, 0x34, 0x12 is a success flag and error code 0x1234 little-endian.
            // IsSuccess and ErrorCode are read by reflection so one theory covers all four
            // classes.
            var reply = CommandBase.Deserialize(DeviceFrame(DataTypes.Response, command.CommandType, 1, 0x34, 0x12));

            Assert.IsType(type, reply);
            Assert.Equal(true, type.GetProperty("IsSuccess").GetValue(reply));
            Assert.Equal((ushort)0x1234, type.GetProperty("ErrorCode").GetValue(reply));
        }

        [Fact]
        public void ParsesAnRTCReplyWhenTheLocalZoneIsAheadOfUtc()
        {
            string zone = Environment.GetEnvironmentVariable("TZ");
            // Clearing the cached data makes TimeZoneInfo.Local read TZ again, and the offset
            // check confirms the zone took effect before the frame is parsed.
            Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo");
            TimeZoneInfo.ClearCachedData();
            try
            {
                Assert.True(TimeZoneInfo.Local.BaseUtcOffset > TimeSpan.Zero);
                var frame = DeviceFrame(DataTypes.Response, CommandTypes.GetRTC, 1, 0, 1, 30, 0x98, 0x08, 0x21, 0x6B);

                var rtc = Assert.IsType<GetRTC>(CommandBase.Deserialize(frame));

                // TimeStamp is compared as a UTC value, and reserializing must reproduce the frame
                // exactly, so the parse and write must not shift the time by the local offset in
                // either direction.
                Assert.Equal(new DateTime(2026, 12, 15, 8, 0, 0, DateTimeKind.Utc), rtc.TimeStamp);
                Assert.Equal(frame, rtc.Serialize());
            }
            finally
            {
                // Restores the previous zone even after a failure, so later tests see the host's
                // own zone.
                Environment.SetEnvironmentVariable("TZ", zone);
                TimeZoneInfo.ClearCachedData();
            }
        }

        [Fact]
        public void SendsHolidaysAsDayOfYearAndYear()
        {
            var request = Addressed(new SetHoliday());
            request.Holidays.Add(new Holiday { Date = new DateTime(2026, 2, 1) });
            request.Holidays.Add(new Holiday { Date = new DateTime(2026, 12, 25), Repeating = true });

            byte[] payload = Payload(request.Serialize());

            Assert.Equal(97, payload.Length);
            // Count byte 2, then for each holiday the day of year as two little-endian bytes and a
            // year byte. Day 32 gives 32, 0; day 359 = 0x167 gives 0x67, 0x01, with 255 in the
            // year byte because that holiday repeats. The 97-byte length shows room beyond the two
            // holidays.
            Assert.Equal(new byte[] { 2, 32, 0, 26, 0x67, 0x01, 255, 0 }, payload.Take(8));
        }

        [Fact]
        public void SendsTheRequestFieldsOfGetTransactionAndSetNetworkConfig()
        {
            var getTransaction = Addressed(new GetTransaction { NumberToSend = 10, SequenseNumber = 0x01020304 });
            // NumberToSend 10 is followed by SequenseNumber written little-endian.
            Assert.Equal(new byte[] { 10, 4, 3, 2, 1 }, Payload(getTransaction.Serialize()));

            var setNetwork = Addressed(new SetNetworkConfig
            {
                IPAddress = IPAddress.Parse("10.1.2.3"),
                SubnetMask = IPAddress.Parse("255.255.255.0"),
                DefaultGateway = IPAddress.Parse("10.1.2.1"),
                PrimaryDNS = IPAddress.Parse("10.1.2.1"),
                SecondaryDNS = IPAddress.Any,
                IsDHCP = true
            });
            // The MAC is reassigned after Addressed, and the payload begins with this address.
            setNetwork.MAC = PhysicalAddress.Parse("00-11-22-33-44-66");
            byte[] payload = Payload(setNetwork.Serialize());
            // After the MAC, the IP address follows with its bytes reversed: 3, 2, 1, 10.
            Assert.Equal(new byte[] { 0x00, 0x11, 0x22, 0x33, 0x44, 0x66, 3, 2, 1, 10 }, payload.Take(10));

            // A serialized request also parses back, recovering the mask and the DHCP flag.
            var parsed = Assert.IsType<SetNetworkConfig>(CommandBase.Deserialize(setNetwork.Serialize()));
            Assert.Equal(IPAddress.Parse("255.255.255.0"), parsed.SubnetMask);
            Assert.True(parsed.IsDHCP);
        }
    }
}
