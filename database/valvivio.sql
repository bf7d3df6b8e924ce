-- Tables and columns the web client (001_AuroraWeb, through its Valvivio business layer) needs
-- beyond those of the comms service (schema.sql). Apply after schema.sql.

-- Users of the client programs, their permissions (role names), sites and preferences.
CREATE TABLE ValvivioPrincipal (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    UserName nvarchar(100) NOT NULL UNIQUE,
    PasswordHash nvarchar(100) NULL,
    PasswordSalt nvarchar(50) NULL,
    RequiresPasswordReset bit NOT NULL DEFAULT 0,
    FailedLoginAttempts int NOT NULL DEFAULT 0,
    IsActive bit NOT NULL DEFAULT 1,
    Deleted bit NOT NULL DEFAULT 0,
    LastUpdate datetime NULL
)
GO
CREATE TABLE ValvivioPrincipalRoles (
    Principal_ID uniqueidentifier NOT NULL,
    RoleName nvarchar(100) NOT NULL,
    PRIMARY KEY (Principal_ID, RoleName)
)
GO
CREATE TABLE ValvivioPrincipalSites (
    Principal_ID uniqueidentifier NOT NULL,
    Site_ID uniqueidentifier NOT NULL,
    PRIMARY KEY (Principal_ID, Site_ID)
)
GO
CREATE TABLE ValvivioPrincipalPreferences (
    Principal_ID uniqueidentifier NOT NULL PRIMARY KEY,
    PreferredCulture nvarchar(10) NULL,
    Theme nvarchar(50) NULL,
    NewPersonAddedToAllSites bit NOT NULL DEFAULT 0,
    AutoEnrollCredToAllPersonsSites bit NOT NULL DEFAULT 0,
    SearchIncludeDeletedPeople bit NOT NULL DEFAULT 0,
    SearchActiveType int NULL,
    SearchVisitType int NULL,
    SearchTodaysVisitsOnly bit NOT NULL DEFAULT 0,
    SearchSortOn nvarchar(50) NULL,
    SearchSortDirection nvarchar(4) NULL,
    SearchPersonType_ID uniqueidentifier NULL,
    SearchSite_ID uniqueidentifier NULL
)
GO
CREATE TABLE ValvivioPrincipalPreferredSites (
    Principal_ID uniqueidentifier NOT NULL,
    Site_ID uniqueidentifier NOT NULL,
    SortOrder int NOT NULL DEFAULT 0,
    PRIMARY KEY (Principal_ID, Site_ID)
)
GO

-- People: types, optional fields, photos and visits.
CREATE TABLE PersonType (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    IsVisitor bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE OptionalField (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    Site_ID uniqueidentifier NULL,
    Deleted bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE PersonOptionalField (
    Person_ID uniqueidentifier NOT NULL,
    OptionalField_ID uniqueidentifier NOT NULL,
    Value nvarchar(50) NULL,
    PRIMARY KEY (Person_ID, OptionalField_ID)
)
GO
CREATE TABLE PersonImage (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Person_ID uniqueidentifier NOT NULL,
    Image varbinary(max) NOT NULL,
    Type int NOT NULL DEFAULT 0,
    Extension int NOT NULL DEFAULT 0,
    IsDefault bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Visit (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Owner_ID uniqueidentifier NOT NULL,
    Arrival datetime NOT NULL,
    Departure datetime NULL,
    Comment nvarchar(max) NULL,
    Status int NOT NULL DEFAULT 0
)
GO
CREATE TABLE VisitAttendees (
    Visit_ID uniqueidentifier NOT NULL,
    Person_ID uniqueidentifier NOT NULL,
    PRIMARY KEY (Visit_ID, Person_ID)
)
GO

-- E-Plex wireless locks (EPlexDoor is in schema.sql): door groups, their schedules, group access
-- levels and best rooms.
CREATE TABLE DoorGroup (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Site_ID uniqueidentifier NOT NULL,
    Name nvarchar(50) NOT NULL,
    Deleted bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE DoorGroupSchedules (
    DoorGroup_ID uniqueidentifier NOT NULL,
    TimeZone_ID uniqueidentifier NOT NULL,
    PRIMARY KEY (DoorGroup_ID, TimeZone_ID)
)
GO
CREATE TABLE EPlexGroupAccessLevel (
    EPlexDoor_ID uniqueidentifier NOT NULL,
    Group_ID uniqueidentifier NOT NULL,
    TimeZone_ID uniqueidentifier NULL,
    PRIMARY KEY (EPlexDoor_ID, Group_ID)
)
GO
CREATE TABLE CredentialBestRooms (
    Credential_ID uniqueidentifier NOT NULL,
    EPlexDoor_ID uniqueidentifier NOT NULL,
    PRIMARY KEY (Credential_ID, EPlexDoor_ID)
)
GO

-- Columns the web reads on the comms service's tables.
ALTER TABLE ApplicationSettings ADD AuroraCustomLogo varbinary(max) NULL
GO
ALTER TABLE ApplicationSettings ADD MiddleNameEnabled bit NOT NULL DEFAULT 0
GO
ALTER TABLE ApplicationSettings ADD CustomPersonIdentifierEnabled bit NOT NULL DEFAULT 0
GO
ALTER TABLE ApplicationSettings ADD CustomPersonIdentifierName nvarchar(50) NULL
GO
ALTER TABLE ApplicationSettings ADD MobileBLERSAKey nvarchar(max) NULL
GO
ALTER TABLE ApplicationSettings ADD MaximumFailedLoginAttempts int NOT NULL DEFAULT 5
GO
ALTER TABLE ApplicationSettings ADD SMTPServer nvarchar(100) NULL
GO
ALTER TABLE ApplicationSettings ADD SMTPPort int NOT NULL DEFAULT 25
GO
ALTER TABLE ApplicationSettings ADD SMTPFromAddress nvarchar(100) NULL
GO
ALTER TABLE ApplicationSettings ADD SMTPUserName nvarchar(100) NULL
GO
ALTER TABLE ApplicationSettings ADD SMTPPassword nvarchar(100) NULL
GO
ALTER TABLE ApplicationSettings ADD SMTPEnableSsl bit NOT NULL DEFAULT 0
GO
ALTER TABLE Person ADD MiddleName nvarchar(50) NULL
GO
ALTER TABLE Person ADD Comment nvarchar(max) NULL
GO
ALTER TABLE Person ADD ADlink bit NOT NULL DEFAULT 0
GO
ALTER TABLE Person ADD Deleted bit NOT NULL DEFAULT 0
GO
ALTER TABLE Credential ADD Description nvarchar(50) NULL
GO
ALTER TABLE Credential ADD RegistrationKey nvarchar(100) NULL
GO
ALTER TABLE CredentialSettingsBySite ADD EnableDeadboltOverride bit NOT NULL DEFAULT 0
GO
ALTER TABLE CredentialSettingsBySite ADD EnablePresent2DoorToggle bit NOT NULL DEFAULT 0
GO
ALTER TABLE CredentialSettingsBySite ADD LastEncoded datetime NULL
GO
ALTER TABLE CredentialSettingsBySite ADD IssueCode int NOT NULL DEFAULT 0
GO
ALTER TABLE CardFormat ADD Name nvarchar(50) NULL
GO
ALTER TABLE CardFormat ADD FacilityCodeLength int NOT NULL DEFAULT 0
GO
ALTER TABLE CardFormat ADD IssueCodeLength int NOT NULL DEFAULT 0
GO
ALTER TABLE [Group] ADD IsEPlex bit NOT NULL DEFAULT 0
GO
ALTER TABLE EPlexDoor ADD DoorGroup_ID uniqueidentifier NULL
GO
ALTER TABLE EPlexDoor ADD Number int NOT NULL DEFAULT 0
GO
ALTER TABLE EPlexDoor ADD HasGateway bit NOT NULL DEFAULT 0
GO
ALTER TABLE EPlexDoor ADD UnlockTime int NOT NULL DEFAULT 5
GO
ALTER TABLE EPlexDoor ADD LockDownStatus int NOT NULL DEFAULT 1
GO

-- The first user: "admin", password "admin", which must be changed at the first sign-in. It
-- holds every permission the web client asks for and is enrolled in every site.
INSERT INTO ValvivioPrincipal (ID, UserName, PasswordHash, PasswordSalt, RequiresPasswordReset) VALUES ('5e2c1c3a-7c1f-4f0e-9a53-2a0d6f1b7e01', 'admin', 'H40SOezj7tTHbJ1fEjkm8GUGXbYPSZy1Fl5qlPBrFok=', 'AAECAwQFBgcICQoLDA0ODw==', 1)
GO
INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName)
SELECT '5e2c1c3a-7c1f-4f0e-9a53-2a0d6f1b7e01', RoleName FROM (
    SELECT 'IsWebEnabled' AS RoleName UNION ALL SELECT 'Administrator' UNION ALL SELECT 'Master'
    UNION ALL SELECT 'View-People' UNION ALL SELECT 'Add-People' UNION ALL SELECT 'Edit-People' UNION ALL SELECT 'Delete-People'
    UNION ALL SELECT 'Edit-OptionalFieldValues' UNION ALL SELECT 'View-OptionalFields'
    UNION ALL SELECT 'Add-PersonPhotos' UNION ALL SELECT 'Delete-PersonPhotos'
    UNION ALL SELECT 'View-Credentials' UNION ALL SELECT 'Add-Credentials' UNION ALL SELECT 'Edit-Credentials' UNION ALL SELECT 'Delete-Credentials'
    UNION ALL SELECT 'View-Visits' UNION ALL SELECT 'Add-Visits' UNION ALL SELECT 'Edit-Visits'
    UNION ALL SELECT 'View-Status' UNION ALL SELECT 'View-DoorStatus' UNION ALL SELECT 'View-FloorStatus' UNION ALL SELECT 'View-OnlineTransactions'
    UNION ALL SELECT 'CanArm' UNION ALL SELECT 'CanDisarm' UNION ALL SELECT 'CanPulse'
    UNION ALL SELECT 'CanRunReports'
    UNION ALL SELECT 'View-TimeZones' UNION ALL SELECT 'Add-TimeZones' UNION ALL SELECT 'Edit-TimeZones' UNION ALL SELECT 'Delete-TimeZones'
    UNION ALL SELECT 'View-GroupAccessLevels' UNION ALL SELECT 'Edit-GroupAccessLevels'
) AS Roles
GO
INSERT INTO ValvivioPrincipalSites (Principal_ID, Site_ID) SELECT '5e2c1c3a-7c1f-4f0e-9a53-2a0d6f1b7e01', ID FROM Site WHERE Deleted = 0
GO

-- =============================================================================================
-- Door, E-Plex lock and floor control (status pages and lockdown)
-- =============================================================================================

-- Commands for E-Plex locks, which only their gateway reaches (stubs/eplex stands in for it): the
-- web queues them, the gateway carries them out and writes the lock's DeviceStatus, LockDownStatus
-- and an Alarm row back. Command: 0 lock, 1 unlock, 2 pulse, 3 sync (Value 1: full sync), 4 clock
-- sync, 5 lockdown (Value: the LockDownStatus asked for). Status: 1 new, 10 done. Dates are UTC.
CREATE TABLE EPlexCommand (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    EPlexDoor_ID uniqueidentifier NOT NULL,
    Command int NOT NULL,
    Value int NULL,
    Principal_ID uniqueidentifier NULL,
    Status int NOT NULL DEFAULT 1,
    DateCreated datetime NOT NULL DEFAULT GETUTCDATE(),
    DateCompleted datetime NULL
)
GO

-- ---------------------------------------------------------------------------------------------
-- People, credentials and visits
-- ---------------------------------------------------------------------------------------------

-- The person types a new installation offers: every person has one (the first is the default).
INSERT INTO PersonType (ID, Name, IsVisitor) VALUES ('7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a01', 'Employee', 0)
GO
INSERT INTO PersonType (ID, Name, IsVisitor) VALUES ('7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a02', 'Visitor', 1)
GO
