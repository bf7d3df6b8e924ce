-- Demo data for the comms service (002_JallaTra) in VirtualElevator mode against the elevator
-- stand-ins (stubs/elevators: KONE on 127.0.0.1:5001 and :5002, TKE on 127.0.0.1:8041/8038) and
-- the panel stand-in (stubs/panel) on 127.0.0.1:10013 playing a KONE DOP panel (type 13, serial
-- 1300001) and a TKE kiosk panel (type 14, serial 1400001), password 1234. Load it after
-- schema.sql, from the machine the service runs on (the comms server row is named HOST_NAME()):
--   mono database/SchemaLoader/bin/Debug/net48/SchemaLoader.exe 127.0.0.1,14330 Aurora database/demo-elevators.sql
-- Grace Hopper (card 4242, credential C4ED0000-0000-4000-8000-000000004242, user number 4242)
-- may reach floors 1 to 5, front doors, through the DOP at floor 1 (kiosk 1) and the kiosk at
-- landing 1 (kiosk 2, group 1, front side).

IF NOT EXISTS (SELECT * FROM CommunicationServers WHERE Name = HOST_NAME())
    INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (NEWID(), HOST_NAME(), 3001)
UPDATE CommunicationServers SET KONEPrimaryHost = '127.0.0.1', KONEPrimaryPort = 5001, KONEBackupHost = '127.0.0.1', KONEBackupPort = 5002, thyssenkruppHost = '127.0.0.1'
WHERE Name = HOST_NAME()
GO

INSERT INTO Site (ID, Name, CustomID) VALUES ('5A1E0000-0000-4000-8000-000000000013', 'Tower', 'TOWER')
INSERT INTO Bank (ID, Site_ID, Name) VALUES ('BA4C0000-0000-4000-8000-000000000013', '5A1E0000-0000-4000-8000-000000000013', 'Bank A')
GO

-- The panels, both online (DeviceStatus 0), and their ECU rows (SubType 1: DOP).
INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number, CommsType, CommsLocation, CommsIPAddress, CommsPort, RegionalTimeZone)
SELECT 'BA0E0000-0000-4000-8000-000000000013', '5A1E0000-0000-4000-8000-000000000013', 13, '1300001', '1234', 'Lobby DOP', 13, 1, ID, '127.0.0.1', 10013, 'UTC'
FROM CommunicationServers WHERE Name = HOST_NAME()
INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number, CommsType, CommsLocation, CommsIPAddress, CommsPort, RegionalTimeZone)
SELECT 'BA0E0000-0000-4000-8000-000000000014', '5A1E0000-0000-4000-8000-000000000013', 14, '1400001', '1234', 'Lobby kiosk', 14, 1, ID, '127.0.0.1', 10013, 'UTC'
FROM CommunicationServers WHERE Name = HOST_NAME()
INSERT INTO DeviceStatus (Device_ID, Status) VALUES ('BA0E0000-0000-4000-8000-000000000013', 0)
INSERT INTO DeviceStatus (Device_ID, Status) VALUES ('BA0E0000-0000-4000-8000-000000000014', 0)
INSERT INTO ECU (Panel_ID, Bank_ID, SubType, Kiosk, Floor_Number, Sides, GroupNumber) VALUES ('BA0E0000-0000-4000-8000-000000000013', 'BA4C0000-0000-4000-8000-000000000013', 1, 1, 1, 1, 1)
INSERT INTO ECU (Panel_ID, Bank_ID, SubType, Kiosk, Floor_Number, Sides, GroupNumber) VALUES ('BA0E0000-0000-4000-8000-000000000014', 'BA4C0000-0000-4000-8000-000000000013', 1, 2, 1, 1, 1)
GO

-- Floors 1 to 5 of bank A on the always time zone, front destination while on, both sides while
-- off; group 1 may reach them (front); the global and specific masks of the site and the DOP.
INSERT INTO [Group] (ID, Number, Name, Active) VALUES ('6A000000-0000-4000-8000-000000000013', 1, 'Tower staff', 1)
INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES ('5A1E0000-0000-4000-8000-000000000013', '6A000000-0000-4000-8000-000000000013')
DECLARE @Floor INT
SET @Floor = 1
WHILE @Floor <= 5
BEGIN
    DECLARE @Floor_ID UNIQUEIDENTIFIER
    SET @Floor_ID = NEWID()
    INSERT INTO [Floor] (ID, Name, Number, TimeZone_ID, DestinationFrontOnMode, DestinationFrontOffMode, DestinationRearOffMode)
    VALUES (@Floor_ID, 'Floor ' + CAST(@Floor AS NVARCHAR(10)), @Floor, '846E966E-2400-2400-2400-2400846E966E', 1, 1, 1)
    INSERT INTO BankFloors (Bank_ID, Floor_ID) VALUES ('BA4C0000-0000-4000-8000-000000000013', @Floor_ID)
    INSERT INTO ElevatorGroupAccessLevel (Floor_ID, Group_ID, TimeZone_ID, DestinationFront, DestinationRear)
    VALUES (@Floor_ID, '6A000000-0000-4000-8000-000000000013', '846E966E-2400-2400-2400-2400846E966E', 1, 0)
    -- Type 0 DOP, 1 COP; State 0 connected, 1 disconnected.
    INSERT INTO KONEGLobalMask (Site_ID, Floor_Number, [Type], [State], Source_Front, Source_Rear, Destination_Front, Destination_Rear)
    VALUES ('5A1E0000-0000-4000-8000-000000000013', @Floor, 0, 0, 1, 0, 1, 0)
    INSERT INTO KONEGLobalMask (Site_ID, Floor_Number, [Type], [State], Source_Front, Source_Rear, Destination_Front, Destination_Rear)
    VALUES ('5A1E0000-0000-4000-8000-000000000013', @Floor, 0, 1, 1, 0, 1, 1)
    INSERT INTO KONEGLobalMask (Site_ID, Floor_Number, [Type], [State], Destination_Front, Destination_Rear)
    VALUES ('5A1E0000-0000-4000-8000-000000000013', @Floor, 1, 0, 1, 0)
    INSERT INTO KONEGLobalMask (Site_ID, Floor_Number, [Type], [State], Destination_Front, Destination_Rear)
    VALUES ('5A1E0000-0000-4000-8000-000000000013', @Floor, 1, 1, 1, 1)
    INSERT INTO KONEMask (Panel_ID, Floor_Number, [State], Destination_Front, Destination_Rear)
    VALUES ('BA0E0000-0000-4000-8000-000000000013', @Floor, 1, 1, 1)
    SET @Floor = @Floor + 1
END
GO

-- Grace Hopper holds card 4242 (hex 1092, stored in the panel's 16 digits) on the tower site, in group 1.
INSERT INTO Person (ID, GivenName, Surname, Email) VALUES ('9E250000-0000-4000-8000-000000004242', 'Grace', 'Hopper', 'grace@example.org')
INSERT INTO Credential (ID, Number, HexNumber, PIN, Type) VALUES ('C4ED0000-0000-4000-8000-000000004242', '4242', '0000000000001092', 2424, 0)
INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES ('9E250000-0000-4000-8000-000000004242', 'C4ED0000-0000-4000-8000-000000004242')
INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, CredentialNumber) VALUES ('C4ED0000-0000-4000-8000-000000004242', '5A1E0000-0000-4000-8000-000000000013', 4242)
INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('C4ED0000-0000-4000-8000-000000004242', '5A1E0000-0000-4000-8000-000000000013', '6A000000-0000-4000-8000-000000000013')
GO
