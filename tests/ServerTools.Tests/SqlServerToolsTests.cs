/*
 * Integration tests that drive the server tools library against a live SQL Server. They cover
 * connection settings, the ticket check, the database lifecycle, backup and restore, log cleanup,
 * msdb jobs, update scripts, purge settings kept in config files, audit rows, config protection
 * and generic data access. Every test uses the static server address and session ticket. The
 * helpers build a new CSqlDbServices for each call, so no connection object is shared between
 * steps. ManagerWithNewDatabase gives each database test a known Visitor row whose later value
 * shows whether a step kept, changed or restored the data.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Xml;
using EVVETIA.GEN.Server.Tools;
using EVVETIA.GEN.Tools;
using Xunit;

namespace ServerTools.Tests
{
    // The SQL jobs through CSqlDbManager, CSqlDbServices, CSqlDbUtilities, CAuditManager and Security, against the
    // SQL Server stand-in on 127.0.0.1 (port from SQLSERVER_PORT, 14330 by default) with the schema loaded.
    public class SqlServerToolsTests
    {
        private const EVVETIATools.SQLServerType Sql2005 = EVVETIATools.SQLServerType.SQLServer2005;
        /// <summary>
        /// The "host,port" form is SQL Server's TCP address syntax. The port comes from
        /// SQLSERVER_PORT and falls back to 14330 when that variable is unset.
        /// </summary>
        private static readonly string Server = "127.0.0.1," + (Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "14330");
        /// <summary>
        /// The ticket is fetched once and shared by every test. The manager calls pass it in, and
        /// JobsAnswerNothingWithoutAValidTicket shows that another value makes them return empty
        /// results.
        /// </summary>
        private static readonly ulong Ticket = MonitoringManager.GetServerSessionTicket();

        private static CSqlDbServices Services(string db = "ServerTools")
        {
            return new CSqlDbServices(Server, db, "sa", "AccessControl1");
        }

        private static CSqlDbManager Manager()
        {
            CSqlDbManager manager = new CSqlDbManager();
            manager.SqlServices = Services();
            return manager;
        }

        /// <summary>
        /// Drops any leftover database of the same name, creates it fresh and seeds Visitor row 1
        /// as "Before". Each test therefore starts from the same data, even after an earlier run
        /// failed part way through.
        /// </summary>
        private static CSqlDbManager ManagerWithNewDatabase(string db)
        {
            CSqlDbManager manager = Manager();
            if (manager.DatabaseExists(db, Ticket))
            {
                manager.DeleteDatabase(db, Ticket);
            }
            // For db "X" the files become the SQL directory plus "\Data\X.mdf" and
            // "\Data\X_log.ldf".
            string data = manager.GetSqlDirectory(Sql2005, Ticket) + "\\Data\\" + db;
            Assert.True(manager.CreateDatabase(db, data + ".mdf", data + "_log.ldf", Ticket));
            // Runs against the new database through its own services object, not the manager's
            // default ServerTools database.
            Services(db).ExecuteSqlStatement("CREATE TABLE Visitor (VisitorID int PRIMARY KEY, Name nvarchar(50)) INSERT INTO Visitor VALUES (1, N'Before')");
            return manager;
        }

        private static string VisitorName(string db)
        {
            return Services(db).GetScalar("SELECT Name FROM Visitor WHERE VisitorID = 1");
        }

        [Fact]
        public void SqlSettingsAndConnectivity()
        {
            CSqlDbManager manager = Manager();
            // Compares the four connection settings in one tuple, so a mismatch shows every value
            // together.
            Assert.Equal((Server, "ServerTools", "sa", "AccessControl1"), (manager.GetSqlServerName(Ticket), manager.GetDatabaseName(Ticket), manager.GetSqlUserName(Ticket), manager.GetSqlUserPassword(Ticket)));
            Assert.Equal(Sql2005, manager.GetSqlServerType(Ticket));
            Assert.True(manager.VerifySqlStartupConnection());
            Assert.True(manager.VerifySqlConnection(0));
            Assert.True(Services().VerifySqlStartupConnection(Server, "ServerTools", "sa", "AccessControl1"));
            // The same credentials fail for a database that does not exist, so the check covers
            // the database name and not only the login.
            Assert.False(Services().VerifySqlStartupConnection(Server, "NoSuchDatabase", "sa", "AccessControl1"));
        }

        [Fact]
        public void JobsAnswerNothingWithoutAValidTicket()
        {
            CSqlDbManager manager = Manager();
            // 12345 is not the issued ticket. Each call then returns an empty or neutral value
            // instead of throwing.
            Assert.Equal(string.Empty, manager.GetSqlUserPassword(12345));
            Assert.Equal(EVVETIATools.SQLServerType.none, manager.GetSqlServerType(12345));
            Assert.False(manager.DatabaseExists("master", 12345));
            // The same query on master succeeds with the real ticket, so the false result above
            // comes from the ticket alone.
            Assert.True(manager.DatabaseExists("master", Ticket));
        }

        [Fact]
        public void DatabaseLifecycle()
        {
            const string db = "ServerToolsLifecycle";
            CSqlDbManager manager = ManagerWithNewDatabase(db);
            Assert.True(manager.DatabaseExists(db, Ticket));
            Assert.True(manager.KillActiveConnections(db, Ticket));
            // Killing sessions on the server does not empty this process's ADO.NET pool. Clearing
            // it drops pooled connections that could otherwise still hold the database and block
            // the detach.
            SqlConnection.ClearAllPools();
            Assert.True(manager.DetachDatabase(db, Ticket));
            Assert.False(manager.DatabaseExists(db, Ticket));
            Assert.True(manager.AttachDatabase(db, Sql2005, Ticket));
            Assert.Equal("Before", VisitorName(db));
            Assert.True(Services().SetDatabaseOffline(db));
            // Reads the first colon-separated field of the status string as a number and checks
            // that its 512 bit is set after the database goes offline.
            Assert.Equal(512, long.Parse(Services().GetDatabaseStatus(db).Split(':')[0]) & 512);
            Assert.True(manager.DeleteDatabase(db, Ticket));
            Assert.False(manager.DatabaseExists(db, Ticket));
            // A second delete of a database that is already gone reports false.
            Assert.False(manager.DeleteDatabase(db, Ticket));
        }

        [Fact]
        public void BackupAndRestoreBringTheDataBack()
        {
            const string db = "ServerToolsBackup";
            string backup = Path.Combine(Path.GetTempPath(), db + ".bak");
            CSqlDbManager manager = ManagerWithNewDatabase(db);
            Assert.True(manager.BackupDatabase(db, backup, Ticket));
            // Changes the row after the backup, so reading "Before" after the restore proves the
            // restore replaced the data.
            Services(db).ExecuteSqlStatement("UPDATE Visitor SET Name = N'After' WHERE VisitorID = 1");
            Assert.True(manager.RestoreDatabase(db, backup, Sql2005, Ticket, true));
            Assert.Equal("Before", VisitorName(db));
            // Deletes every row and then restores again through the overload with the extra
            // argument, which must bring the row back too.
            Services(db).ExecuteSqlStatement("DELETE FROM Visitor");
            Assert.True(manager.RestoreDatabase(db, backup, Sql2005, Ticket, true, 60));
            Assert.Equal("Before", VisitorName(db));
            // A backup path with no file behind it makes the restore return false.
            Assert.False(manager.RestoreDatabase(db, backup + ".missing", Sql2005, Ticket));
            manager.DeleteDatabase(db, Ticket);
            Assert.False(manager.BackupDatabase("NoSuchDatabase", backup, Ticket));
        }

        [Fact]
        public void LogCleanupKeepsTheDatabase()
        {
            const string db = "ServerToolsLogCleanup";
            CSqlDbManager manager = ManagerWithNewDatabase(db);
            Assert.True(manager.CleanupDbLogFile(db, Ticket));
            // Both log cleanup overloads succeed in a row, and the checks below show that the
            // database and its row survive them.
            Assert.True(manager.CleanupDbLogFile(db, Sql2005, Ticket));
            SqlConnection.ClearAllPools();
            Assert.True(manager.DatabaseExists(db, Ticket));
            Assert.Equal("Before", VisitorName(db));
            manager.DeleteDatabase(db, Ticket);
        }

        [Fact]
        public void PurgeAndBackupJobsAreScheduledAndRun()
        {
            CSqlDbManager manager = Manager();
            CSqlDbServices msdb = Services("msdb");
            const string jobs = "SELECT COUNT(*) FROM msdb.dbo.sysjobs WHERE name IN (N'PurgeTransactions', N'BackupKeepLastWeek', N'ServerToolsBackup')";
            // Removes any jobs left by earlier runs so the count starts at zero.
            msdb.ExecuteSqlStatement("DELETE FROM msdb.dbo.sysjobs WHERE name IN (N'PurgeTransactions', N'BackupKeepLastWeek', N'ServerToolsBackup')");
            Assert.True(manager.CreateJobPurgeTransactions(true, 6, Ticket));
            Assert.True(manager.CreateJobBackupKeepLastWeek(Sql2005, "023000", Ticket));
            Assert.True(manager.CreateBackupJob("ServerToolsBackup", "Nightly", 4, Path.Combine(Path.GetTempPath(), "Nightly.bak"), "20240101", "010000", 1, 0, 0, "99991231", "235959", Ticket));
            Assert.Equal("3", msdb.GetScalar(jobs));
            // Calling with false removes the purge job, so the count drops from 3 to 2.
            Assert.True(manager.CreateJobPurgeTransactions(false, 6, Ticket));
            Assert.Equal("2", msdb.GetScalar(jobs));

            const string oldRows = "SELECT COUNT(*) FROM TRANSACTIONS WHERE TRANSACTDATE < DATEADD(day, -30, GETDATE())";
            // Inserts a transaction dated 40 days back. It falls inside the 30-day window the
            // purge below clears.
            Services().ExecuteSqlStatement("INSERT INTO TRANSACTIONS (TRANSACTDATE, SITEID, OPERATORID, OPERATIONID, TRANSSTATUSID, MOREINFO) VALUES (DATEADD(day, -40, GETDATE()), 1, 1, 1, 0, N'old')");
            Assert.NotEqual("0", Services().GetScalar(oldRows));
            // 30 with unit type 1 means 30 days, matching the day mapping in the theory data
            // below. The row inserted 40 days back must be gone afterwards.
            Assert.True(manager.ExecutePurgeByDayOrMonth(30, 1, Ticket, 60));
            Assert.Equal("0", Services().GetScalar(oldRows));

            string backupFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ServerToolsKeepLastWeek")).FullName;
            Assert.True(manager.ExecuteBackupKeepLastWeek("ServerTools", backupFolder, Ticket));
            // DayOfWeek runs from Sunday = 0, so the file suffix runs from 1 to 7. On a Wednesday
            // (3) the file is ServerTools_4.bak.
            string backup = backupFolder + "\\ServerTools_" + ((int)DateTime.Now.DayOfWeek + 1) + ".bak";
            // The last schedule info ends with the path of the backup just written.
            Assert.EndsWith(" - " + backup, manager.GetLastScheduleInfo(Ticket));
        }

        [Fact]
        public void UpdateScriptRunsOnTheDatabaseAndAFailingOneIsReported()
        {
            CSqlDbManager manager = ManagerWithNewDatabase("ServerToolsUpdate");
            string script = Path.Combine(Path.GetTempPath(), "ServerToolsUpdate.sql"), output = script + ".out";
            string error = null;
            // GO lines split the script into two batches. The second batch both records version
            // 1.1 and changes the Visitor row.
            File.WriteAllText(script, "CREATE TABLE DBVERSION (DBVERSION nvarchar(50), DATEVERSION datetime DEFAULT GETDATE())\nGO\n" +
                "INSERT INTO DBVERSION (DBVERSION) VALUES (N'1.1')\nUPDATE Visitor SET Name = N'After' WHERE VisitorID = 1\nGO\n");
            Assert.True(manager.UpdateDatabase("ServerToolsUpdate", script, output, Ticket, ref error));
            Assert.Equal(string.Empty, error);
            Assert.Equal("1.1", Services("ServerToolsUpdate").GetDbVersion("DBVERSION", "DBVERSION"));
            Assert.Equal("After", VisitorName("ServerToolsUpdate"));

            File.WriteAllText(script, "UPDATE NoSuchTable SET Name = N'x'\nGO\n");
            // The call still returns true when the script fails. The failure shows only through
            // the ref error text and the output file.
            Assert.True(manager.UpdateDatabase("ServerToolsUpdate", script, output, Ticket, ref error));
            Assert.Equal("The update script " + script + " failed; see " + output + ".", error);
            Assert.Contains("Invalid object name 'NoSuchTable'.", File.ReadAllText(output));

            // Manager() points at ServerTools, not ServerToolsUpdate, so this reads that
            // database's version "1.0" and not the "1.1" written above.
            Assert.Equal("1.0", manager.GetDbVersion("DBVERSION", "DBVERSION", Ticket));
            Assert.Equal("1.0", manager.GetDbVersion("DBVERSION", "DBVERSION", "DATEVERSION", Ticket));
        }

        [Theory]
        [InlineData(0, 12, true, "12", "month")]
        [InlineData(1, 365, true, "365", "day")]
        [InlineData(1, 0, true, null, null)]
        [InlineData(0, 13, false, "6", "month")]
        [InlineData(1, 366, false, "6", "month")]
        [InlineData(1, -1, false, "6", "month")]
        [InlineData(2, 5, false, "6", "month")]
        public void PurgeFrequencyIsKeptInTheConfigFileWithinItsBounds(int unitType, int units, bool accepted, string value, string unit)
        {
            string configFile = "PurgeSettings.config";
            string path = AppDomain.CurrentDomain.BaseDirectory + configFile;
            // Rewrites the file with purge 6 and unit month before each case. A rejected case must
            // leave exactly these values.
            File.WriteAllText(path, "<configuration><appSettings><add key=\"purge\" value=\"6\" /><add key=\"purgeUnit\" value=\"month\" /></appSettings></configuration>");

            // The cases show the rules. Unit type 0 (month) accepts up to 12 and unit type 1 (day)
            // up to 365. Zero units is accepted and removes both keys, so both read back as null.
            // Values of 13, 366 or -1, and unit type 2, are refused and change nothing.
            Assert.Equal(accepted, Manager().SetPurgeFrequencyByDayOrMonth(configFile, "purge", "purgeUnit", unitType, units, Ticket));
            XmlDocument config = new XmlDocument();
            config.Load(path);
            Assert.Equal(value, (config.SelectSingleNode("//add[@key='purge']/@value") as XmlAttribute)?.Value);
            Assert.Equal(unit, (config.SelectSingleNode("//add[@key='purgeUnit']/@value") as XmlAttribute)?.Value);
        }

        [Fact]
        public void PurgeAndBackupSettingsAreReadFromTheConfig()
        {
            CSqlDbManager manager = Manager();
            // Reads the test host's own config file, which must hold purgeFrequency 3 with unit 1
            // and a backup time of 02:30.
            string configFile = Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            int unitType = -1;
            Assert.Equal(3, manager.GetPurgeFrequencyByDayOrMonth(configFile, "purgeFrequency", "purgeFrequencyUnit", ref unitType, Ticket));
            Assert.Equal(1, unitType);
            Assert.Equal(3, manager.GetPurgeFrequency(configFile, "purgeFrequency", Ticket));
            Assert.Equal(new TimeSpan(2, 30, 0), manager.GetActiveTimeBackupKeepLastWeek(configFile, "backupKeepLastWeekTime", Ticket).TimeOfDay);
        }

        [Fact]
        public void AuditTrailRowsAreWritten()
        {
            string moreInfo = "Backup " + Guid.NewGuid();
            // The Guid makes MoreInfo unique, so the check below can only match this run's row.
            CAuditManager audit = new CAuditManager { SqlServices = Services(), SiteID = 1, OperatorID = 1, Operation = 141, TransactionStatus = 0, MoreInfo = moreInfo };
            Assert.True(audit.AddTransaction());
            // The last schedule info ends with the MoreInfo of the newest transaction row, which
            // here is the row just added.
            Assert.EndsWith(" - " + moreInfo, Manager().GetLastScheduleInfo(Ticket));

            Assert.True(audit.WriteTransaction(1, 1, 142, 0, 987654321, "wireless " + moreInfo));
            // Counts rows with this operation and text to prove that exactly one row was written.
            Assert.Equal("1", Services().GetScalar("SELECT COUNT(*) FROM TRANSACTIONS WHERE OPERATIONID = 142 AND MOREINFO = N'wireless " + moreInfo + "'"));
        }

        [Theory]
        [InlineData(0u, 1u, 141u)]
        [InlineData(1u, 0u, 141u)]
        [InlineData(1u, 1u, 0u)]
        public void AuditRowNeedsSiteOperatorAndOperation(uint site, uint operatorId, uint operation)
        {
            // Each case sets one of site, operator or operation to zero, and any one zero makes
            // AddTransaction refuse the row.
            CAuditManager audit = new CAuditManager { SqlServices = Services(), SiteID = site, OperatorID = operatorId, Operation = operation, MoreInfo = "refused" };
            Assert.False(audit.AddTransaction());
        }

        [Fact]
        public void ConfigSectionProtectionReadsAndLeavesAnUnprotectedFile()
        {
            string exe = Path.Combine(Path.GetTempPath(), "ServerToolsProtection.exe");
            string content = "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><connectionStrings /><appSettings><add key=\"a\" value=\"1\" /></appSettings></configuration>";
            // The config file is found by adding ".config" to the executable's path, so an empty
            // file is written at that path first.
            File.WriteAllText(exe, string.Empty);
            File.WriteAllText(exe + ".config", content);
            Assert.False(Security.IsConfigFileProtected(exe, false));
            Security.ToggleAppSettingsSectionProtection(exe, false, false);
            // A toggle on an unprotected file with these flags must leave the content exactly as
            // written.
            Assert.Equal(content, File.ReadAllText(exe + ".config"));
        }

        [Fact]
        public void GenericDataAccess()
        {
            CSqlDbServices services = Services();
            string moreInfo = "generic " + Guid.NewGuid();
            // The parameters go by ref to the stored procedure. The numeric values are typed as
            // short, and MoreInfo carries the unique marker.
            Hashtable parameters = new Hashtable { { "@SiteID", (short)1 }, { "@OperatorID", (short)1 }, { "@OperationID", (short)143 }, { "@TransactionStatusID", (short)0 }, { "@MoreInfo", moreInfo } };
            Assert.NotNull(services.QueryByStoredProc("spInsertTransaction", "ServerTools", ref parameters));
            Assert.Equal(1, services.GetDataSet("SELECT COUNT(*) AS Counted FROM TRANSACTIONS WHERE OPERATIONID = 143 AND MOREINFO = N'" + moreInfo + "'").Tables[0].Rows[0]["Counted"]);
            // A failing query through CSqlDbServices yields a DataSet with no tables rather than
            // an exception. CSqlDbUtilities throws instead, as the last line shows.
            Assert.Empty(services.GetDataSet("SELECT * FROM NoSuchTable").Tables);

            CSqlDbUtilities utilities = new CSqlDbUtilities(Server, "ServerTools", "sa", "AccessControl1");
            // The command has no connection of its own. Each class runs it on the connection it
            // builds from its own settings.
            SqlCommand byMoreInfo = new SqlCommand("SELECT OPERATIONID FROM TRANSACTIONS WHERE MOREINFO = @MoreInfo");
            byMoreInfo.Parameters.AddWithValue("@MoreInfo", moreInfo);
            DataSet fromServices = new DataSet(), fromUtilities = new DataSet();
            Assert.True(services.ExecuteSqlCommandInDS(byMoreInfo, ref fromServices));
            Assert.True(utilities.ExecuteSqlCommandInDS(byMoreInfo, ref fromUtilities));
            Assert.Equal(143, Convert.ToInt32(fromServices.Tables[0].Rows[0][0]));
            Assert.Equal(143, Convert.ToInt32(fromUtilities.Tables[0].Rows[0][0]));
            // Both classes must see the same row count when pointed at the same database.
            Assert.Equal(services.GetScalar("SELECT COUNT(*) FROM TRANSACTIONS"), utilities.GetScalar("SELECT COUNT(*) FROM TRANSACTIONS"));
            Assert.ThrowsAny<Exception>(() => utilities.GetScalar("SELECT * FROM NoSuchTable"));
        }
    }
}
