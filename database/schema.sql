-- Valvivio database: the tables and columns the comms service (002_JallaTra) reads and writes,
-- the tables it shares with the web client, the single ApplicationSettings row, and the stored
-- procedures the service calls. T-SQL for SQL Server; batches are separated by GO lines.
-- Tables the web alone needs live in valvivio.sql. No foreign keys: the service writes rows
-- that point at Guid.Empty (Person.PersonType_ID, Credential.LastUpdateBy).
--
-- Two time zones are built in and are never rows of [TimeZone]: the code compares their IDs.
--   846E966E-2400-2400-2400-2400846E966E  always (sent to a panel as zone 255)
--   846E966E-0000-0000-0000-0000846E966E  never  (sent to a panel as zone 0)
-- The principal AFCBA8CA-6327-4E6B-B7A5-DC04C7DF884B is the system ("Valvivio System").

-- ---------------------------------------------------------------------------------------------
-- Settings and communication servers
-- ---------------------------------------------------------------------------------------------

CREATE TABLE ApplicationSettings (
    ID INT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    SymelorMode BIT NOT NULL DEFAULT 0,
    AutoDeleteOnExpiry INT NOT NULL DEFAULT 0,
    AutoDisablePanels BIT NOT NULL DEFAULT 0,
    DuplicatePINS BIT NOT NULL DEFAULT 0
)
GO

INSERT INTO ApplicationSettings (SymelorMode, AutoDeleteOnExpiry, AutoDisablePanels, DuplicatePINS) VALUES (0, 0, 0, 0)
GO

-- A comms service registers itself here on its first start (ID, Name, ListenPort).
CREATE TABLE CommunicationServers (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Name NVARCHAR(50) NOT NULL,
    ListenPort INT NOT NULL DEFAULT 3001,
    EncryptionLength INT NOT NULL DEFAULT 256,
    EncryptionKey NVARCHAR(64) NULL,
    OutputFilePath NVARCHAR(260) NULL,
    UDPRemoteHost NVARCHAR(50) NULL,
    UDPRemotePort INT NULL,
    UDPLocalHost NVARCHAR(50) NULL,
    UDPLocalPort INT NULL,
    KONEPrimaryHost NVARCHAR(50) NULL,
    KONEPrimaryPort INT NULL,
    KONEBackupHost NVARCHAR(50) NULL,
    KONEBackupPort INT NULL,
    thyssenkruppHost NVARCHAR(50) NULL
)
GO

CREATE TABLE SoftwareConnections (
    PrincipalID UNIQUEIDENTIFIER NOT NULL,
    MachineName NVARCHAR(256) NOT NULL,
    SoftwareName NVARCHAR(256) NOT NULL,
    PrincipalName NVARCHAR(256) NULL,
    LastSeen DATETIME NULL,
    LastLogIn DATETIME NULL,
    SoftwareVersion NVARCHAR(50) NULL
)
GO

CREATE TABLE OutputModuleColumn (
    Type INT NOT NULL PRIMARY KEY,
    Used BIT NOT NULL DEFAULT 0,
    Position INT NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------------------------------------
-- Sites, panels and their devices
-- ---------------------------------------------------------------------------------------------

CREATE TABLE Site (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Name NVARCHAR(50) NOT NULL,
    CustomID NVARCHAR(50) NULL,
    Deleted BIT NOT NULL DEFAULT 0,
    PollingSuspended BIT NOT NULL DEFAULT 0,
    ExtendedMemory BIT NOT NULL DEFAULT 0,
    ResetAntiPassbackTime INT NOT NULL DEFAULT -1,
    DefaultTimeZone_ID UNIQUEIDENTIFIER NULL
)
GO

-- CommsType: 0 serial, 1 TCP, 2 reverse. CommsLocation: CommunicationServers.ID.
-- CommsPort: TCP port, or the COM number for serial. CommsBaudRate: 0 = 57600, 1 = 115200.
-- FirmwareVersion is text as the panel reports it; the service reads it when numeric.
CREATE TABLE Panel (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Type INT NOT NULL,
    SerialNumber NVARCHAR(50) NOT NULL,
    Password NVARCHAR(50) NOT NULL,
    OldPassword NVARCHAR(50) NULL,
    Name NVARCHAR(50) NOT NULL,
    Number INT NOT NULL DEFAULT 0,
    Deleted BIT NOT NULL DEFAULT 0,
    CommsType INT NOT NULL DEFAULT 1,
    CommsLocation UNIQUEIDENTIFIER NULL,
    CommsIPAddress NVARCHAR(50) NULL,
    CommsPort INT NOT NULL DEFAULT 0,
    CommsBaudRate INT NULL,
    CommsMasterPanel_ID UNIQUEIDENTIFIER NULL,
    RegionalTimeZone NVARCHAR(100) NOT NULL DEFAULT 'UTC',
    ExtendedMemory BIT NOT NULL DEFAULT 0,
    FirmwareVersion NVARCHAR(50) NULL,
    CallbackTime INT NULL,
    IOCBComms BIT NOT NULL DEFAULT 0,
    CardCountdown BIT NOT NULL DEFAULT 0,
    LockdownLED BIT NOT NULL DEFAULT 0,
    ReaderLED BIT NOT NULL DEFAULT 0,
    ExtendedEntryRelay BIT NOT NULL DEFAULT 0,
    CardLockoutSkip BIT NOT NULL DEFAULT 0,
    SupervisionMode INT NOT NULL DEFAULT 0,
    ReaderJumpers NVARCHAR(10) NULL
)
GO

CREATE TABLE PanelJumperSettings (
    Panel_ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    J18 NVARCHAR(10) NULL,
    J16 NVARCHAR(20) NULL,
    J3 NVARCHAR(10) NULL,
    PanelTime DATETIME NULL,
    LastUpdate DATETIME NULL,
    DIPSwitch BIT NULL,
    PCBBoardID NVARCHAR(10) NULL,
    PCBBoardRevision NVARCHAR(10) NULL,
    FPGACodeRevision NVARCHAR(10) NULL,
    IOCBTest NVARCHAR(10) NULL,
    Master NVARCHAR(10) NULL,
    ModelType INT NULL,
    IsHoliday BIT NULL
)
GO

-- One row per device (panel, door, reader, input, output, IOCB point, floor), keyed by its ID.
-- Status for a panel: 0 online, 1 disabled (not polled), 2 lost, 3 in recovery (only disaster
-- recovery packages, action 62, run).
CREATE TABLE DeviceStatus (
    Device_ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Status INT NOT NULL DEFAULT 0,
    TroubleStatus INT NULL,
    ArmedStatus INT NULL,
    ArmedStatusReason INT NULL,
    ArmedStatusUpdateOn DATETIME NULL,
    DefaultArmedStatus INT NULL,
    CommsErrorCount INT NULL,
    LastPolled DATETIME NULL,
    TimedUnlock DATETIME NULL
)
GO

CREATE TABLE ACU (
    Panel_ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    AntiPassback_ID UNIQUEIDENTIFIER NULL,
    GlobalIODoorHeldOpen BIT NOT NULL DEFAULT 0,
    GlobalIODoorAlarmTripped BIT NOT NULL DEFAULT 0,
    PowerFailureOutput_ID UNIQUEIDENTIFIER NULL,
    KeypadDuressOutput_ID UNIQUEIDENTIFIER NULL,
    InvalidCredentialOutput_ID UNIQUEIDENTIFIER NULL,
    PowerFailureDelay INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE AntiPassback (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    AntiPassbackMode INT NOT NULL DEFAULT 0,
    AntiPassbackTimedMinutes INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE AntiPassbackGroups (
    AntiPassback_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE Door (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Number INT NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    RelayUnlockTime INT NULL,
    DoorHeldOpenTime INT NULL,
    OperationMode INT NULL,
    AccessibilityRelayUnlockTime INT NULL,
    AccessibilityDoorHeldOpenTime INT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL,
    ShuntOnly BIT NOT NULL DEFAULT 0,
    ForcedEntryOutput_ID UNIQUEIDENTIFIER NULL,
    DoorHeldOpenOutput_ID UNIQUEIDENTIFIER NULL,
    DualCustodyTimeZone_ID UNIQUEIDENTIFIER NULL,
    DualCustodyTimeOut INT NULL,
    DualCustodyOnMode INT NULL,
    DualCustodyOffMode INT NULL
)
GO

CREATE TABLE Reader (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Number INT NOT NULL,
    Direction INT NOT NULL DEFAULT 0,
    RTE INT NOT NULL DEFAULT 0,
    Antipassback BIT NOT NULL DEFAULT 0,
    Present3_ID UNIQUEIDENTIFIER NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL,
    TimeZoneOnMode INT NULL,
    TimeZoneOffMode INT NULL
)
GO

CREATE TABLE DoorReaders (
    Door_ID UNIQUEIDENTIFIER NOT NULL,
    Reader_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE Input (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Number INT NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    Mode INT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL,
    AssignedOutput_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE AuxiliaryOutput (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Number INT NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    OffName NVARCHAR(50) NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL
)
GO

-- Type: 1 input, 0 output.
CREATE TABLE IOCB (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Number INT NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    Type INT NOT NULL,
    Timer INT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE IOCBRule (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    PrimaryInput_ID UNIQUEIDENTIFIER NULL,
    SecondaryInput_ID UNIQUEIDENTIFIER NULL,
    Output_ID UNIQUEIDENTIFIER NULL,
    InputOperator INT NULL,
    Mode INT NULL
)
GO

CREATE TABLE IORule (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Input_ID UNIQUEIDENTIFIER NULL,
    Output_ID UNIQUEIDENTIFIER NULL,
    OutputPanel_ID UNIQUEIDENTIFIER NULL,
    SecurityLevel INT NOT NULL DEFAULT 0,
    LastUpdate DATETIME NULL,
    LastUpdateBy UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE ReaderDiag (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    ReaderDiagInfo NVARCHAR(4000) NULL,
    RawHex NVARCHAR(50) NULL,
    [Date] DATETIME NULL
)
GO

-- Rows are written positionally: ID, Principal_ID, MemoryLocation, MemoryData.
CREATE TABLE MemoryViewer (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Principal_ID UNIQUEIDENTIFIER NOT NULL,
    MemoryLocation NVARCHAR(50) NULL,
    MemoryData NVARCHAR(4000) NULL
)
GO

-- ---------------------------------------------------------------------------------------------
-- Elevators (ECU panels, banks, floors) and KONE masks
-- ---------------------------------------------------------------------------------------------

-- SubType: 1 DOP, 2 COP.
CREATE TABLE ECU (
    Panel_ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Bank_ID UNIQUEIDENTIFIER NULL,
    SubType INT NOT NULL DEFAULT 1,
    Kiosk INT NOT NULL DEFAULT 0,
    Floor_Number INT NOT NULL DEFAULT 0,
    Sides INT NOT NULL DEFAULT 0,
    GroupNumber INT NOT NULL DEFAULT 0,
    Deleted BIT NOT NULL DEFAULT 0,
    FloorSelectionTime INT NULL,
    TelephoneSelectionTime INT NULL
)
GO

CREATE TABLE Bank (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    Deleted BIT NOT NULL DEFAULT 0
)
GO

CREATE TABLE BankFloors (
    Bank_ID UNIQUEIDENTIFIER NOT NULL,
    Floor_ID UNIQUEIDENTIFIER NOT NULL
)
GO

-- The four Destination*Mode columns are the floor's KONE destination mask while the floor's
-- time zone is on or off (sp_GetKONEConnectedMask).
CREATE TABLE [Floor] (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Name NVARCHAR(50) NOT NULL,
    Number INT NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL,
    DestinationFrontOnMode BIT NOT NULL DEFAULT 0,
    DestinationRearOnMode BIT NOT NULL DEFAULT 0,
    DestinationFrontOffMode BIT NOT NULL DEFAULT 0,
    DestinationRearOffMode BIT NOT NULL DEFAULT 0
)
GO

CREATE TABLE KONEGLobalMask (
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Floor_Number INT NOT NULL,
    [Type] INT NOT NULL,
    [State] INT NOT NULL,
    Source_Front BIT NOT NULL DEFAULT 0,
    Source_Rear BIT NOT NULL DEFAULT 0,
    Destination_Front BIT NOT NULL DEFAULT 0,
    Destination_Rear BIT NOT NULL DEFAULT 0
)
GO

CREATE TABLE KONEMask (
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Floor_Number INT NOT NULL,
    [State] INT NOT NULL DEFAULT 0,
    Destination_Front BIT NOT NULL DEFAULT 0,
    Destination_Rear BIT NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------------------------------------
-- Groups, time zones, schedules and holidays
-- ---------------------------------------------------------------------------------------------

CREATE TABLE [Group] (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Number INT NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    Active BIT NOT NULL DEFAULT 0,
    IntrusionUserNumber INT NULL
)
GO

CREATE TABLE SiteGroups (
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE DoorGroupAccessLevel (
    Reader_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NOT NULL
)
GO

-- DestinationFront/DestinationRear: which sides of the floor the group may reach (sp_GetKONEAccess).
CREATE TABLE ElevatorGroupAccessLevel (
    Floor_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NOT NULL,
    DestinationFront BIT NOT NULL DEFAULT 1,
    DestinationRear BIT NOT NULL DEFAULT 0
)
GO

-- Type 0: a schedule the panels run.
CREATE TABLE [TimeZone] (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Name NVARCHAR(50) NOT NULL,
    Type INT NOT NULL DEFAULT 0,
    Deleted BIT NOT NULL DEFAULT 0,
    GlobalMessage BIT NOT NULL DEFAULT 0
)
GO

CREATE TABLE SiteTimeZones (
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZoneNumber INT NOT NULL
)
GO

-- Status 1: the time zone is on at that panel.
CREATE TABLE TimeZoneStatus (
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NOT NULL,
    Status INT NOT NULL DEFAULT 0
)
GO

-- Start and stop times are DATETIME values of which only the hour and minute count.
CREATE TABLE Schedule (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    TimeZone_ID UNIQUEIDENTIFIER NOT NULL,
    IsDefaultOffSchedule BIT NOT NULL DEFAULT 0,
    MondayStart DATETIME NULL,
    MondayStop DATETIME NULL,
    TuesdayStart DATETIME NULL,
    TuesdayStop DATETIME NULL,
    WednesdayStart DATETIME NULL,
    WednesdayStop DATETIME NULL,
    ThursdayStart DATETIME NULL,
    ThursdayStop DATETIME NULL,
    FridayStart DATETIME NULL,
    FridayStop DATETIME NULL,
    SaturdayStart DATETIME NULL,
    SaturdayStop DATETIME NULL,
    SundayStart DATETIME NULL,
    SundayStop DATETIME NULL,
    Holiday1Start DATETIME NULL,
    Holiday1Stop DATETIME NULL,
    Holiday2Start DATETIME NULL,
    Holiday2Stop DATETIME NULL,
    Holiday3Start DATETIME NULL,
    Holiday3Stop DATETIME NULL
)
GO

-- RecurrenceMode: 0 on HolidayDate (to HolidayEndDate), 1 every year on that day, 2 every year
-- on the RecurrenceWeek-th RecurrenceDay (0 = Sunday) of RecurrenceMonth.
CREATE TABLE Holiday (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    IsMaster BIT NOT NULL DEFAULT 0,
    Name NVARCHAR(50) NOT NULL,
    HolidayDate DATETIME NULL,
    HolidayEndDate DATETIME NULL,
    RecurrenceMode INT NOT NULL DEFAULT 0,
    RecurrenceMonth INT NULL,
    RecurrenceWeek INT NULL,
    RecurrenceDay INT NULL,
    SecurityLevel INT NOT NULL DEFAULT 0,
    Deleted BIT NOT NULL DEFAULT 0,
    LastUpdate DATETIME NULL,
    LastUpdateBy UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE SiteHolidays (
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Holiday_ID UNIQUEIDENTIFIER NOT NULL,
    HolidayType INT NOT NULL,
    SecurityLevel INT NOT NULL DEFAULT 0,
    LastUpdate DATETIME NULL,
    LastUpdateBy UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE FirstPersonIn (
    Reader_ID UNIQUEIDENTIFIER NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE FirstPersonInGroups (
    Door_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE DualCustodyGroups (
    Door_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NOT NULL,
    Type INT NOT NULL
)
GO

-- ---------------------------------------------------------------------------------------------
-- Present3 readers and intrusion panels
-- ---------------------------------------------------------------------------------------------

CREATE TABLE Present3 (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Mode INT NOT NULL DEFAULT 0
)
GO

-- Rows are written positionally: Present3_ID, Group_ID, Type.
CREATE TABLE Present3Groups (
    Present3_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NULL,
    Type INT NOT NULL
)
GO

-- Rows are written positionally: Present3_ID, TimeZone_ID.
CREATE TABLE Present3TimeZones (
    Present3_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE Present3IntrusionPartitions (
    Present3_ID UNIQUEIDENTIFIER NOT NULL,
    IntrusionPartition_ID UNIQUEIDENTIFIER NOT NULL,
    IntrusionPanel_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE Present3IntrusionAreas (
    Present3_ID UNIQUEIDENTIFIER NOT NULL,
    IntrusionArea_ID UNIQUEIDENTIFIER NOT NULL,
    IntrusionPanel_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE IntrusionPartition (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Number INT NOT NULL
)
GO

CREATE TABLE IntrusionArea (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Number INT NOT NULL
)
GO

CREATE TABLE IntrusionUser (
    Number INT NOT NULL,
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    PIN NVARCHAR(20) NOT NULL
)
GO

-- ---------------------------------------------------------------------------------------------
-- People and credentials
-- ---------------------------------------------------------------------------------------------

CREATE TABLE Person (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    GivenName NVARCHAR(50) NOT NULL,
    Surname NVARCHAR(50) NOT NULL,
    Email NVARCHAR(256) NULL,
    CustomID NVARCHAR(50) NULL,
    IsActive BIT NOT NULL DEFAULT 1,
    Accessibility BIT NOT NULL DEFAULT 0,
    PersonType_ID UNIQUEIDENTIFIER NULL,
    LastUpdate DATETIME NULL,
    LastUpdateBy UNIQUEIDENTIFIER NULL
)
GO

-- CardFormat.Type 1: a format the panels store.
CREATE TABLE CardFormat (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Type INT NOT NULL
)
GO

-- Type: Valvivio.DAL.CredentialType (0 Valvivio ... 12 MobileBLE).
CREATE TABLE Credential (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Number NVARCHAR(50) NOT NULL,
    HexNumber NVARCHAR(50) NULL,
    PIN INT NOT NULL DEFAULT 0,
    Type INT NOT NULL DEFAULT 0,
    IsActive BIT NOT NULL DEFAULT 1,
    HasLockdownAccess BIT NOT NULL DEFAULT 0,
    Deleted BIT NOT NULL DEFAULT 0,
    CardFormat_ID UNIQUEIDENTIFIER NULL,
    LastUpdate DATETIME NULL,
    LastUpdateBy UNIQUEIDENTIFIER NULL
)
GO

-- CredentialNumber: the card's number in the panel's 17-byte record (three bytes) and its
-- transactions; a row inserted without one (the web's save, disaster recovery) is given the next.
CREATE TABLE CredentialSettingsBySite (
    Credential_ID UNIQUEIDENTIFIER NOT NULL,
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    CredentialNumber INT IDENTITY(1, 1) NOT NULL,
    ValidFrom DATETIME NULL,
    ValidTo DATETIME NULL,
    LimitedUses INT NULL,
    OriginalLimitedUses INT NULL,
    IsTemporary BIT NOT NULL DEFAULT 0,
    TemporaryGroup_ID UNIQUEIDENTIFIER NULL,
    Deleted BIT NOT NULL DEFAULT 0,
    PRIMARY KEY (Credential_ID, Site_ID)
)
GO

CREATE TABLE CredentialSiteGroups (
    Credential_ID UNIQUEIDENTIFIER NOT NULL,
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Group_ID UNIQUEIDENTIFIER NULL
)
GO

-- Rows are written positionally: Person_ID, Credential_ID.
CREATE TABLE PersonCredentials (
    Person_ID UNIQUEIDENTIFIER NOT NULL,
    Credential_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE PersonCredentialsHistory (
    Person_ID UNIQUEIDENTIFIER NOT NULL,
    Credential_ID UNIQUEIDENTIFIER NOT NULL,
    Assigned DATETIME NULL
)
GO

CREATE TABLE PersonSettingsBySite (
    Person_ID UNIQUEIDENTIFIER NOT NULL,
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    IntrusionUserNumber INT NULL,
    PRIMARY KEY (Person_ID, Site_ID)
)
GO

CREATE TABLE PersonLastSeen (
    Person_ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Credential_ID UNIQUEIDENTIFIER NULL,
    Reader_ID UNIQUEIDENTIFIER NULL,
    Site_ID UNIQUEIDENTIFIER NULL,
    LastSeen DATETIME NULL
)
GO

-- E-Plex doors of a site; Dirty marks a lock whose credential list must be sent again.
CREATE TABLE EPlexDoor (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Name NVARCHAR(50) NOT NULL,
    Deleted BIT NOT NULL DEFAULT 0,
    Dirty BIT NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------------------------------------
-- Transactions, alarms, logging rules and the command queue
-- ---------------------------------------------------------------------------------------------

-- Status: 'N' new.
CREATE TABLE Alarm (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Credential_Number NVARCHAR(50) NULL,
    GivenName NVARCHAR(50) NULL,
    Surname NVARCHAR(50) NULL,
    Type INT NOT NULL,
    [DateTime] DATETIME NOT NULL,
    Status NVARCHAR(1) NOT NULL DEFAULT 'N',
    DateTimeDone DATETIME NULL,
    Site_ID UNIQUEIDENTIFIER NULL,
    Panel_ID UNIQUEIDENTIFIER NULL,
    TransType INT NOT NULL,
    AccessType_ID UNIQUEIDENTIFIER NULL,
    Credential_ID UNIQUEIDENTIFIER NULL,
    Person_ID UNIQUEIDENTIFIER NULL,
    Direction INT NULL,
    Location NVARCHAR(60) NULL,
    DeviceType INT NULL,
    Device_Number INT NULL
)
GO

CREATE TABLE SystemTransaction (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Site_ID UNIQUEIDENTIFIER NULL,
    TransactionDate DATETIME NOT NULL,
    Type INT NOT NULL,
    ObjectType NVARCHAR(50) NULL,
    ObjectString NVARCHAR(256) NULL,
    ValvivioPrincipal_ID UNIQUEIDENTIFIER NULL,
    Workstation NVARCHAR(256) NULL,
    DescriptionFormat NVARCHAR(MAX) NULL
)
GO

CREATE TABLE TransactionSettings (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Active BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE DeviceTransaction (
    Device_ID UNIQUEIDENTIFIER NOT NULL,
    TransactionType INT NOT NULL,
    TransactionSettings_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE LoggingSettings (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Type INT NOT NULL
)
GO

CREATE TABLE LoggingFilter (
    TransactionSettings_ID UNIQUEIDENTIFIER NOT NULL,
    TimeZone_ID UNIQUEIDENTIFIER NULL,
    LoggingSettingsOn_ID UNIQUEIDENTIFIER NULL,
    LoggingSettingsOff_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE ResponseInstruction (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    TransactionSettings_ID UNIQUEIDENTIFIER NOT NULL,
    Location NVARCHAR(256) NULL,
    Instruction NVARCHAR(MAX) NULL,
    Map_ID UNIQUEIDENTIFIER NULL
)
GO

CREATE TABLE ResponseInstructionContacts (
    ResponseInstruction_ID UNIQUEIDENTIFIER NOT NULL,
    Contact_ID UNIQUEIDENTIFIER NOT NULL
)
GO

CREATE TABLE EmergencyContact (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    ResponseInstruction_ID UNIQUEIDENTIFIER NOT NULL
)
GO

-- The command queue. Status: 1 new, 30 in progress, 10 done, 20 failed. DateCreated and
-- DateCompleted are UTC. A done package moves to ServerPackageHistory, kept for 24 hours.
-- MemoryLocation is text: a memory address in decimal, or a credential ID for card updates.
CREATE TABLE ServerPackage (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY DEFAULT NEWID(),
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Package NVARCHAR(MAX) NULL,
    Answer NVARCHAR(500) NULL,
    RequestedAction INT NOT NULL,
    MemoryLocation NVARCHAR(50) NULL,
    MemoryBank INT NULL,
    MemoryAmount INT NULL,
    [Priority] INT NOT NULL DEFAULT 5,
    Status INT NOT NULL DEFAULT 1,
    DateCreated DATETIME NOT NULL DEFAULT GETUTCDATE(),
    DateCompleted DATETIME NULL
)
GO

CREATE TABLE ServerPackageHistory (
    ID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    Site_ID UNIQUEIDENTIFIER NOT NULL,
    Panel_ID UNIQUEIDENTIFIER NOT NULL,
    Package NVARCHAR(MAX) NULL,
    Answer NVARCHAR(500) NULL,
    RequestedAction INT NOT NULL,
    MemoryLocation NVARCHAR(50) NULL,
    MemoryBank INT NULL,
    MemoryAmount INT NULL,
    [Priority] INT NOT NULL,
    Status INT NOT NULL,
    DateCreated DATETIME NOT NULL,
    DateCompleted DATETIME NULL
)
GO

-- =============================================================================================
-- Stored procedures
-- =============================================================================================

-- Queues one command for a panel.
CREATE PROCEDURE InsertServerPackage
    @ID UNIQUEIDENTIFIER,
    @Site_ID UNIQUEIDENTIFIER,
    @Panel_ID UNIQUEIDENTIFIER,
    @Package NVARCHAR(MAX) = NULL,
    @RequestedAction INT,
    @MemoryLocation NVARCHAR(50) = NULL,
    @MemoryBank INT = NULL,
    @Answer NVARCHAR(500) = NULL,
    @MemoryAmount INT = NULL
AS
BEGIN
    INSERT INTO ServerPackage (ID, Site_ID, Panel_ID, Package, Answer, RequestedAction, MemoryLocation, MemoryBank, MemoryAmount)
    VALUES (@ID, @Site_ID, @Panel_ID, @Package, @Answer, @RequestedAction, @MemoryLocation, @MemoryBank, @MemoryAmount)
END
GO

-- Sets a package's status. A done package (10) moves to ServerPackageHistory; a failed one (20)
-- gets its completion time, after which the service deletes it.
CREATE PROCEDURE sp_UpdateServerPackageStatus
    @ID UNIQUEIDENTIFIER,
    @Status INT
AS
BEGIN
    IF @Status = 10
    BEGIN
        INSERT INTO ServerPackageHistory (ID, Site_ID, Panel_ID, Package, Answer, RequestedAction, MemoryLocation, MemoryBank, MemoryAmount, [Priority], Status, DateCreated, DateCompleted)
        SELECT ID, Site_ID, Panel_ID, Package, Answer, RequestedAction, MemoryLocation, MemoryBank, MemoryAmount, [Priority], @Status, DateCreated, GETUTCDATE()
        FROM ServerPackage WHERE ID = @ID
        DELETE FROM ServerPackage WHERE ID = @ID
    END
    ELSE IF @Status = 20
        UPDATE ServerPackage SET Status = @Status, DateCompleted = GETUTCDATE() WHERE ID = @ID
    ELSE
        UPDATE ServerPackage SET Status = @Status WHERE ID = @ID
END
GO

-- Disables (status 1: no longer polled) the panels of a communication server that have been
-- lost (status 2) with no reply for 24 hours.
CREATE PROCEDURE sp_AutoDisablePanels
    @CommsID UNIQUEIDENTIFIER,
    @PrincipalID UNIQUEIDENTIFIER,
    @Workstation NVARCHAR(256)
AS
BEGIN
    UPDATE DeviceStatus SET Status = 1
    FROM DeviceStatus
    INNER JOIN Panel ON Panel.ID = DeviceStatus.Device_ID
    WHERE Panel.CommsLocation = @CommsID
        AND Panel.Deleted = 0
        AND DeviceStatus.Status = 2
        AND DeviceStatus.LastPolled < DATEADD(HOUR, -24, GETUTCDATE())
END
GO

-- Queues the card update (U, N) or delete (D) of one credential for every card-holding panel
-- of a site: RequestedAction 49 with the credential ID in MemoryLocation, once while one waits.
CREATE PROCEDURE sp_CredentialSitePackages
    @CredentialID UNIQUEIDENTIFIER,
    @SiteID UNIQUEIDENTIFIER,
    @UpdateType NVARCHAR(1)
AS
BEGIN
    INSERT INTO ServerPackage (ID, Site_ID, Panel_ID, Package, RequestedAction, MemoryLocation)
    SELECT NEWID(), Panel.Site_ID, Panel.ID, @UpdateType, 49, CONVERT(NVARCHAR(50), @CredentialID)
    FROM Panel
    WHERE Panel.Site_ID = @SiteID
        AND Panel.Deleted = 0
        AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12 OR Panel.Type = 18)
        AND NOT EXISTS (SELECT ServerPackage.ID FROM ServerPackage
            WHERE ServerPackage.Panel_ID = Panel.ID
                AND ServerPackage.RequestedAction = 49
                AND ServerPackage.Status = 1
                AND ServerPackage.Package = @UpdateType
                AND ServerPackage.MemoryLocation = CONVERT(NVARCHAR(50), @CredentialID))
END
GO

-- The same for every site the credential has settings at.
CREATE PROCEDURE sp_CredentialPackages
    @CredentialID UNIQUEIDENTIFIER,
    @UpdateType NVARCHAR(1)
AS
BEGIN
    DECLARE @SiteID UNIQUEIDENTIFIER
    DECLARE SiteCursor CURSOR LOCAL FOR
        SELECT Site_ID FROM CredentialSettingsBySite WHERE Credential_ID = @CredentialID
    OPEN SiteCursor
    FETCH NEXT FROM SiteCursor INTO @SiteID
    WHILE @@FETCH_STATUS = 0
    BEGIN
        EXEC sp_CredentialSitePackages @CredentialID = @CredentialID, @SiteID = @SiteID, @UpdateType = @UpdateType
        FETCH NEXT FROM SiteCursor INTO @SiteID
    END
    CLOSE SiteCursor
    DEALLOCATE SiteCursor
END
GO

-- Marks the E-Plex locks at the credential's sites dirty, so their lists are sent again.
CREATE PROCEDURE sp_MarkLocksDirtyByCredential
    @Credential_ID UNIQUEIDENTIFIER
AS
BEGIN
    UPDATE EPlexDoor SET Dirty = 1
    FROM EPlexDoor
    INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Site_ID = EPlexDoor.Site_ID
    WHERE CredentialSettingsBySite.Credential_ID = @Credential_ID
        AND EPlexDoor.Deleted = 0
END
GO

-- A panel reported the credential expired. When ApplicationSettings.AutoDeleteOnExpiry is on,
-- the credential is deleted and removed from the panels and locks of its sites.
CREATE PROCEDURE sp_SingleAutoDeleteOnExpiry
    @Person_ID UNIQUEIDENTIFIER,
    @Credential_ID UNIQUEIDENTIFIER,
    @Site_ID UNIQUEIDENTIFIER,
    @Principal_ID UNIQUEIDENTIFIER,
    @Workstation NVARCHAR(256)
AS
BEGIN
    DECLARE @AutoDeleteOnExpiry INT
    SET @AutoDeleteOnExpiry = (SELECT TOP 1 AutoDeleteOnExpiry FROM ApplicationSettings)
    IF @AutoDeleteOnExpiry IS NULL OR @AutoDeleteOnExpiry = 0
        RETURN

    UPDATE Credential SET Deleted = 1, IsActive = 0, LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID
    WHERE ID = @Credential_ID
    UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID WHERE ID = @Person_ID

    EXEC sp_CredentialPackages @CredentialID = @Credential_ID, @UpdateType = N'D'
    EXEC sp_MarkLocksDirtyByCredential @Credential_ID
END
GO

-- The floors a credential may reach through a KONE panel's bank: floors its groups at the site
-- have access to, with the always time zone or a time zone that is on at a panel of the site.
-- DF and DR: front and rear destination access.
CREATE PROCEDURE sp_GetKONEAccess
    @Site_ID UNIQUEIDENTIFIER,
    @Cred_ID UNIQUEIDENTIFIER,
    @Panel_ID UNIQUEIDENTIFIER
AS
BEGIN
    SELECT [Floor].Number,
        CAST(MAX(CAST(ElevatorGroupAccessLevel.DestinationFront AS INT)) AS BIT) AS DF,
        CAST(MAX(CAST(ElevatorGroupAccessLevel.DestinationRear AS INT)) AS BIT) AS DR
    FROM ECU
    INNER JOIN BankFloors ON BankFloors.Bank_ID = ECU.Bank_ID
    INNER JOIN [Floor] ON [Floor].ID = BankFloors.Floor_ID
    INNER JOIN ElevatorGroupAccessLevel ON ElevatorGroupAccessLevel.Floor_ID = [Floor].ID
    INNER JOIN CredentialSiteGroups ON CredentialSiteGroups.Group_ID = ElevatorGroupAccessLevel.Group_ID
    INNER JOIN Credential ON Credential.ID = CredentialSiteGroups.Credential_ID
    WHERE ECU.Panel_ID = @Panel_ID
        AND CredentialSiteGroups.Credential_ID = @Cred_ID
        AND CredentialSiteGroups.Site_ID = @Site_ID
        AND Credential.Deleted = 0
        AND Credential.IsActive = 1
        AND (ElevatorGroupAccessLevel.TimeZone_ID = '846E966E-2400-2400-2400-2400846E966E'
            OR EXISTS (SELECT TimeZoneStatus.Status FROM TimeZoneStatus
                INNER JOIN Panel ON Panel.ID = TimeZoneStatus.Panel_ID
                WHERE Panel.Site_ID = @Site_ID
                    AND TimeZoneStatus.TimeZone_ID = ElevatorGroupAccessLevel.TimeZone_ID
                    AND TimeZoneStatus.Status = 1))
    GROUP BY [Floor].Number
    ORDER BY [Floor].Number
END
GO

-- The floors of a KONE panel's bank with their connected-mode destination masks. Status 1: the
-- floor's time zone is the always zone or is on at a panel of the site.
CREATE PROCEDURE sp_GetKONEConnectedMask
    @Panel_ID UNIQUEIDENTIFIER
AS
BEGIN
    SELECT [Floor].Number,
        CASE WHEN [Floor].TimeZone_ID = '846E966E-2400-2400-2400-2400846E966E'
            OR EXISTS (SELECT TimeZoneStatus.Status FROM TimeZoneStatus
                INNER JOIN Panel SitePanel ON SitePanel.ID = TimeZoneStatus.Panel_ID
                WHERE SitePanel.Site_ID = Panel.Site_ID
                    AND TimeZoneStatus.TimeZone_ID = [Floor].TimeZone_ID
                    AND TimeZoneStatus.Status = 1)
            THEN 1 ELSE 0 END AS Status,
        [Floor].DestinationFrontOnMode,
        [Floor].DestinationRearOnMode,
        [Floor].DestinationFrontOffMode,
        [Floor].DestinationRearOffMode
    FROM ECU
    INNER JOIN Panel ON Panel.ID = ECU.Panel_ID
    INNER JOIN BankFloors ON BankFloors.Bank_ID = ECU.Bank_ID
    INNER JOIN [Floor] ON [Floor].ID = BankFloors.Floor_ID
    WHERE ECU.Panel_ID = @Panel_ID
    ORDER BY [Floor].Number
END
GO
