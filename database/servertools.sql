-- Product database of the server tools (007_EVVETIAGENServerTools): the audit trail table
-- TRANSACTIONS, the schema version table, and the procedures CAuditManager, CSqlDbManager and
-- CSqlDbServices call. Load it into the database named by the tools' sqlDatabaseName setting.
-- T-SQL for SQL Server; batches are separated by GO lines.

CREATE TABLE TRANSACTIONS (
    TRANSACTIONID BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    SITEID SMALLINT NOT NULL,
    OPERATORID SMALLINT NOT NULL,
    OPERATIONID SMALLINT NOT NULL,
    TRANSSTATUSID SMALLINT NOT NULL,
    TRANSACTIONREQUESTID BIGINT NULL,
    MOREINFO NVARCHAR(MAX) NULL,
    TRANSACTDATE DATETIME NOT NULL DEFAULT GETDATE()
)
GO

-- One row per applied schema version; the newest DATEVERSION is the current one.
CREATE TABLE DBVERSION (
    DBVERSION NVARCHAR(50) NOT NULL,
    DATEVERSION DATETIME NOT NULL DEFAULT GETDATE()
)
GO

INSERT INTO DBVERSION (DBVERSION) VALUES (N'1.0')
GO

-- =============================================================================================
-- Audit trail
-- =============================================================================================

CREATE PROCEDURE spInsertTransaction
    @SiteID SMALLINT,
    @OperatorID SMALLINT,
    @OperationID SMALLINT,
    @TransactionStatusID SMALLINT,
    @MoreInfo NVARCHAR(MAX) = NULL
AS
BEGIN
    INSERT INTO TRANSACTIONS (SITEID, OPERATORID, OPERATIONID, TRANSSTATUSID, MOREINFO)
    VALUES (@SiteID, @OperatorID, @OperationID, @TransactionStatusID, @MoreInfo)
END
GO

CREATE PROCEDURE spInsertWirelessTransaction
    @SiteID SMALLINT,
    @OperatorID SMALLINT,
    @OperationID SMALLINT,
    @TransactionStatusID SMALLINT,
    @TransactionRequestID BIGINT,
    @MoreInfo NVARCHAR(MAX) = NULL
AS
BEGIN
    INSERT INTO TRANSACTIONS (SITEID, OPERATORID, OPERATIONID, TRANSSTATUSID, TRANSACTIONREQUESTID, MOREINFO)
    VALUES (@SiteID, @OperatorID, @OperationID, @TransactionStatusID, @TransactionRequestID, @MoreInfo)
END
GO

-- =============================================================================================
-- Purge and backup runs
-- =============================================================================================

-- Deletes the audit rows older than @frequency months (@unitType 0) or days (@unitType 1) and
-- returns how many it deleted.
CREATE PROCEDURE spExecutePurge
    @frequency INT,
    @unitType INT = 0
AS
BEGIN
    DECLARE @cutoff DATETIME
    DECLARE @purged INT
    IF @unitType = 1
        SET @cutoff = DATEADD(DAY, -@frequency, GETDATE())
    ELSE
        SET @cutoff = DATEADD(MONTH, -@frequency, GETDATE())
    SET @purged = (SELECT COUNT(*) FROM TRANSACTIONS WHERE TRANSACTDATE < @cutoff)
    DELETE FROM TRANSACTIONS WHERE TRANSACTDATE < @cutoff
    RETURN @purged
END
GO

-- Backs the database up into the folder @file, one file per weekday (<db>_<1..7>.bak, 1 =
-- Sunday) overwritten a week later, so the last seven days are kept. Each backup is recorded as
-- operation 141 (scheduled backup) with status 0, which GetLastScheduleInfo shows.
CREATE PROCEDURE spExecuteBackupKeepLastWeek
    @dbname NVARCHAR(128) = NULL,
    @file NVARCHAR(260)
AS
BEGIN
    DECLARE @database NVARCHAR(128)
    DECLARE @path NVARCHAR(400)
    SET @database = ISNULL(@dbname, DB_NAME())
    SET @path = @file + N'\' + @database + N'_' + CONVERT(NVARCHAR(1), DATEPART(WEEKDAY, GETDATE())) + N'.bak'
    BACKUP DATABASE @database TO DISK = @path WITH INIT, NOSKIP
    INSERT INTO TRANSACTIONS (SITEID, OPERATORID, OPERATIONID, TRANSSTATUSID, MOREINFO)
    VALUES (0, 0, 141, 0, @path)
END
GO

-- =============================================================================================
-- SQL Server Agent jobs (msdb)
-- =============================================================================================

-- Creates (or replaces) the Agent job @jobName with one T-SQL step that runs @command in
-- @database, on one schedule: @freqType 1 once, 4 every @freqInterval days, 8 on the
-- @freqInterval days (bit mask, 1 = Sunday) every @recurrenceFactor weeks, 16 on day
-- @freqInterval every @recurrenceFactor months. Dates are yyyymmdd and times hhmmss; the start
-- date defaults to today.
CREATE PROCEDURE spCreateJob
    @jobName NVARCHAR(128),
    @userName NVARCHAR(128),
    @database NVARCHAR(128),
    @command NVARCHAR(4000),
    @scheduleName NVARCHAR(128),
    @freqType INT,
    @freqInterval INT,
    @recurrenceFactor INT = 0,
    @startDate INT = NULL,
    @startTime INT = 0,
    @endDate INT = 99991231,
    @endTime INT = 235959
AS
BEGIN
    IF @startDate IS NULL
        SET @startDate = YEAR(GETDATE()) * 10000 + MONTH(GETDATE()) * 100 + DAY(GETDATE())
    IF EXISTS (SELECT job_id FROM msdb.dbo.sysjobs WHERE name = @jobName)
        EXEC msdb.dbo.sp_delete_job @job_name = @jobName
    EXEC msdb.dbo.sp_add_job @job_name = @jobName, @owner_login_name = @userName
    EXEC msdb.dbo.sp_add_jobstep @job_name = @jobName, @step_name = @jobName, @subsystem = N'TSQL', @database_name = @database, @command = @command
    EXEC msdb.dbo.sp_add_jobschedule @job_name = @jobName, @name = @scheduleName, @freq_type = @freqType,
        @freq_interval = @freqInterval, @freq_recurrence_factor = @recurrenceFactor,
        @active_start_date = @startDate, @active_start_time = @startTime,
        @active_end_date = @endDate, @active_end_time = @endTime
    EXEC msdb.dbo.sp_add_jobserver @job_name = @jobName
END
GO

-- A backup job of @dbName to the file @bkpLocation. @schType is the Agent frequency type:
-- 1 once, 4 every @occursEvery days, 8 on the @daysInWeek days every @occursEvery weeks,
-- 16 on day @dayInMonth every @occursEvery months.
CREATE PROCEDURE spCreateJobBackup
    @dbName NVARCHAR(128),
    @userName NVARCHAR(128),
    @jobName NVARCHAR(128),
    @schName NVARCHAR(128),
    @schType INT,
    @bkpLocation NVARCHAR(260),
    @activeStartDate NVARCHAR(8),
    @activeStartTime NVARCHAR(6),
    @occursEvery INT,
    @daysInWeek INT,
    @dayInMonth INT,
    @activeEndDate NVARCHAR(8),
    @activeEndTime NVARCHAR(6)
AS
BEGIN
    DECLARE @command NVARCHAR(4000)
    DECLARE @frequencyInterval INT
    DECLARE @recurrenceFactor INT
    DECLARE @startDate INT
    DECLARE @startTime INT
    DECLARE @endDate INT
    DECLARE @endTime INT
    SET @command = N'BACKUP DATABASE [' + @dbName + N'] TO DISK = N''' + REPLACE(@bkpLocation, N'''', N'''''') + N''' WITH INIT, NOSKIP'
    SET @frequencyInterval = @occursEvery
    SET @recurrenceFactor = 0
    IF @schType = 8
    BEGIN
        SET @frequencyInterval = @daysInWeek
        SET @recurrenceFactor = @occursEvery
    END
    IF @schType = 16
    BEGIN
        SET @frequencyInterval = @dayInMonth
        SET @recurrenceFactor = @occursEvery
    END
    SET @startDate = CAST(@activeStartDate AS INT)
    SET @startTime = CAST(@activeStartTime AS INT)
    SET @endDate = CAST(@activeEndDate AS INT)
    SET @endTime = CAST(@activeEndTime AS INT)
    EXEC spCreateJob @jobName = @jobName, @userName = @userName, @database = @dbName, @command = @command,
        @scheduleName = @schName, @freqType = @schType, @freqInterval = @frequencyInterval,
        @recurrenceFactor = @recurrenceFactor, @startDate = @startDate, @startTime = @startTime,
        @endDate = @endDate, @endTime = @endTime
END
GO

-- The daily job BackupKeepLastWeek that runs spExecuteBackupKeepLastWeek into the folder
-- @bkpDir at @activeTime (hhmmss).
CREATE PROCEDURE spCreateJobBackupKeepLastWeek
    @userName NVARCHAR(128),
    @bkpDir NVARCHAR(260),
    @activeTime INT
AS
BEGIN
    DECLARE @database NVARCHAR(128)
    DECLARE @command NVARCHAR(4000)
    SET @database = DB_NAME()
    SET @command = N'EXEC spExecuteBackupKeepLastWeek @dbname = N''' + @database + N''', @file = N''' + REPLACE(@bkpDir, N'''', N'''''') + N''''
    EXEC spCreateJob @jobName = N'BackupKeepLastWeek', @userName = @userName, @database = @database, @command = @command,
        @scheduleName = N'BackupKeepLastWeek', @freqType = 4, @freqInterval = 1, @startTime = @activeTime
END
GO

-- The daily job PurgeTransactions (at midnight) that deletes the audit rows older than
-- @frequency months.
CREATE PROCEDURE spCreateJobPurge
    @userName NVARCHAR(128),
    @frequency INT
AS
BEGIN
    DECLARE @database NVARCHAR(128)
    DECLARE @command NVARCHAR(4000)
    SET @database = DB_NAME()
    SET @command = N'EXEC spExecutePurge @frequency = ' + CONVERT(NVARCHAR(10), @frequency)
    EXEC spCreateJob @jobName = N'PurgeTransactions', @userName = @userName, @database = @database, @command = @command,
        @scheduleName = N'PurgeTransactions', @freqType = 4, @freqInterval = 1
END
GO

-- =============================================================================================
-- Update script
-- =============================================================================================

-- Runs the T-SQL script file @inFile against @dbName on the server with sqlcmd, writing its
-- output to @outFile. @outError says what failed; it is empty on success.
CREATE PROCEDURE spUpdateDatabase
    @sqlServerName NVARCHAR(128),
    @dbName NVARCHAR(128),
    @inFile NVARCHAR(260),
    @outFile NVARCHAR(260),
    @outError NVARCHAR(4000) OUTPUT
AS
BEGIN
    DECLARE @command NVARCHAR(4000)
    DECLARE @result INT
    SET @outError = N''
    SET @command = N'sqlcmd -b -E -S "' + @sqlServerName + N'" -d "' + @dbName + N'" -i "' + @inFile + N'" -o "' + @outFile + N'"'
    EXEC @result = master.dbo.xp_cmdshell @command
    IF @result <> 0
        SET @outError = N'The update script ' + @inFile + N' failed; see ' + @outFile + N'.'
    RETURN @result
END
GO
