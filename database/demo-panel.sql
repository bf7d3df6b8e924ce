-- Demo data for a first run of the comms service (002_JallaTra) against the panel stand-in
-- (stubs/panel) on 127.0.0.1:10001 as serial 1000001, password 1234. Load it after schema.sql,
-- from the machine the service runs on (the comms server row is named after HOST_NAME(), which
-- is the machine name the service looks itself up by):
--   mono database/SchemaLoader/bin/Debug/net48/SchemaLoader.exe 127.0.0.1,14330 Aurora database/demo-panel.sql
-- Every event is also written as one CSV line to /tmp/accesscontrol-output.csv and sent by UDP
-- from 127.0.0.1:15001 to 127.0.0.1:15000.

IF NOT EXISTS (SELECT * FROM CommunicationServers WHERE Name = HOST_NAME())
    INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (NEWID(), HOST_NAME(), 3001)
UPDATE CommunicationServers SET OutputFilePath = '/tmp/accesscontrol-output.csv', UDPRemoteHost = '127.0.0.1', UDPRemotePort = 15000, UDPLocalHost = '127.0.0.1', UDPLocalPort = 15001
WHERE Name = HOST_NAME()
GO

-- The output line: transaction type, time, device number, panel, site, credential, person.
DELETE FROM OutputModuleColumn
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (1, 1, 1)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (2, 1, 2)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (4, 1, 3)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (7, 1, 4)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (10, 1, 5)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (12, 1, 6)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (15, 1, 7)
INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (16, 1, 8)
GO

INSERT INTO Site (ID, Name, CustomID) VALUES ('5A1E0000-0000-4000-8000-000000000001', 'Demo site', 'DEMO')
GO

-- A CA4000 (type 1) on TCP (CommsType 1), and its status row: 0 online.
INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number, CommsType, CommsLocation, CommsIPAddress, CommsPort, RegionalTimeZone)
SELECT 'BA0E0000-0000-4000-8000-000000000001', '5A1E0000-0000-4000-8000-000000000001', 1, '1000001', '1234', 'Front office', 1, 1, ID, '127.0.0.1', 10001, 'UTC'
FROM CommunicationServers WHERE Name = HOST_NAME()
INSERT INTO DeviceStatus (Device_ID, Status) VALUES ('BA0E0000-0000-4000-8000-000000000001', 0)
GO

-- Door 1 with its entry reader 1.
INSERT INTO Door (ID, Panel_ID, Number, Name) VALUES ('D0010000-0000-4000-8000-000000000001', 'BA0E0000-0000-4000-8000-000000000001', 1, 'Main door')
INSERT INTO Reader (ID, Panel_ID, Number, Direction) VALUES ('BEAD0000-0000-4000-8000-000000000001', 'BA0E0000-0000-4000-8000-000000000001', 1, 0)
INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES ('D0010000-0000-4000-8000-000000000001', 'BEAD0000-0000-4000-8000-000000000001')
INSERT INTO DeviceStatus (Device_ID, Status) VALUES ('D0010000-0000-4000-8000-000000000001', 0)
GO

-- Ada Lovelace holds card 1234 (hex 4D2, stored in the panel's 16 digits; PIN 4321) on the demo site.
INSERT INTO Person (ID, GivenName, Surname, Email, PersonType_ID) VALUES ('9E250000-0000-4000-8000-000000000001', 'Ada', 'Lovelace', 'ada@example.org', '7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a01')
INSERT INTO Credential (ID, Number, HexNumber, PIN, Type) VALUES ('6F1C2A54-3B1D-4E55-9A3E-2F7A0C9D1B11', '1234', '00000000000004D2', 4321, 0)
INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES ('9E250000-0000-4000-8000-000000000001', '6F1C2A54-3B1D-4E55-9A3E-2F7A0C9D1B11')
INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, CredentialNumber) VALUES ('6F1C2A54-3B1D-4E55-9A3E-2F7A0C9D1B11', '5A1E0000-0000-4000-8000-000000000001', 1)
GO
