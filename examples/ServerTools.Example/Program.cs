/*
 * Runs host and client in one process. The host part registers a TCP channel from remotingAddress
 * and remotingPort, configures and starts a CMonitoringManager, and publishes it together with a
 * plain CSqlDbManager; the client part then reaches both only through proxies on that channel.
 * Login yields a ticket that the later manager calls carry. The backup comes before the change so
 * the restore can be checked against the old name, the audit row comes before reading the last
 * schedule, and logout comes before stopping the host. Each check goes through Show into allDone,
 * which sets the exit code.
 */
using System;
using System.Collections;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using EVVETIA.GEN.Server.Tools;
using EVVETIA.GEN.Tools;

namespace ServerTools.Example
{
    /// <summary>
    /// Does the server host's part (publishes CMonitoringManager and CSqlDbManager on a loopback remoting
    /// channel, with the settings of its .exe.config), then, as a client of that channel, logs in for a
    /// ticket and has a database created, backed up, changed, restored, an audit row written and a purge run.
    /// </summary>
    internal static class Program
    {
        private static int Main()
        {
            // GetValue throws when a key is missing or cannot be converted, so every key read
            // below must be in the config file.
            AppSettingsReader settings = new AppSettingsReader();
            string address = (string)settings.GetValue("remotingAddress", typeof(string));
            int port = (int)settings.GetValue("remotingPort", typeof(int));

            // --- host ---
            Hashtable channelProperties = new Hashtable();
            channelProperties["name"] = "ServerTools";
            channelProperties["port"] = port;
            // The channel binds to the configured address only, and machineName puts that address
            // into the URIs it publishes.
            channelProperties["bindTo"] = address;
            channelProperties["machineName"] = address;
            TcpChannel channel = new TcpChannel(channelProperties, null, null);
            ChannelServices.RegisterChannel(channel, false);

            CMonitoringManager hostMonitoring = new CMonitoringManager();
            // The manager writes its event log through its own LogEvent method.
            hostMonitoring.SetEventLog(hostMonitoring.LogEvent);
            hostMonitoring.SetTicketExpiryTimeMinutes((int)settings.GetValue("ticketExpiryTimeMinutes", typeof(int)));
            hostMonitoring.SetWebClientHeartbeatTimeout((int)settings.GetValue("webClientHeartbeatTimeoutSeconds", typeof(int)));
            hostMonitoring.SetNumberOfCyclesBeforeCleaning((int)settings.GetValue("numberOfCyclesBeforeCleaning", typeof(int)));
            hostMonitoring.NotifyMMClientsOnEvent(true);
            hostMonitoring.StartSendToSubscriberThread();
            hostMonitoring.StartCheckSendEventToMonitoringManagerThreadWatchdogTimer();
            hostMonitoring.StartHeartbeatChecker();
            // Marshal publishes this already configured instance, so remote callers see the
            // settings and threads set up above; CSqlDbManager is published with no setup.
            RemotingServices.Marshal(hostMonitoring, "CMonitoringManager.rem", typeof(CMonitoringManager));
            RemotingServices.Marshal(new CSqlDbManager(), "CSqlDbManager.rem", typeof(CSqlDbManager));
            Console.WriteLine("Host: CMonitoringManager and CSqlDbManager published on tcp://" + address + ":" + port);

            // --- client ---
            string url = "tcp://" + address + ":" + port + "/";
            // Although host and client share the process, these calls go through the TCP channel
            // like any remote client's.
            CMonitoringManager monitoring = (CMonitoringManager)Activator.GetObject(typeof(CMonitoringManager), url + "CMonitoringManager.rem");
            CSqlDbManager sqlManager = (CSqlDbManager)Activator.GetObject(typeof(CSqlDbManager), url + "CSqlDbManager.rem");
            bool allDone = true;

            // Login fills the ticket through ref, and every manager call below passes it back.
            ulong ticket = 0;
            EVVETIATools.eMonRetCodes rc = monitoring.Login(1, Environment.MachineName, EVVETIATools.eClientType.WindowsClient,
                EVVETIATools.eWinAppType.DBManagement, "ServerTools example", string.Empty, ref ticket);
            Console.WriteLine("Login: " + monitoring.GetMonRetCodesMessage(rc, ticket) + ", ticket " + ticket
                + ", clients logged in: " + monitoring.GetLoggedClientQty(ticket));

            Console.WriteLine("SQL Server " + sqlManager.GetSqlServerName(ticket) + " (" + sqlManager.GetSqlServerType(ticket)
                + "), database " + sqlManager.GetDatabaseName(ticket) + ", reachable: " + sqlManager.VerifySqlStartupConnection());

            string dataDirectory = (string)settings.GetValue("exampleDataDirectory", typeof(string));
            Directory.CreateDirectory(dataDirectory);
            string db = "ServerToolsExample";
            string backupFile = Path.Combine(dataDirectory, db + ".bak");
            // A database left by an earlier run is deleted so that CreateDatabase starts fresh.
            if (sqlManager.DatabaseExists(db, ticket))
            {
                sqlManager.DeleteDatabase(db, ticket);
            }
            allDone &= Show("Create database " + db, sqlManager.CreateDatabase(db, Path.Combine(dataDirectory, db + ".mdf"), Path.Combine(dataDirectory, db + "_log.ldf"), ticket));
            allDone &= Show("Database exists", sqlManager.DatabaseExists(db, ticket));

            // Connects straight to SQL Server with the name and credentials the manager reports,
            // not through the remoting channel.
            CSqlDbServices exampleDb = new CSqlDbServices(sqlManager.GetSqlServerName(ticket), db, sqlManager.GetSqlUserName(ticket), sqlManager.GetSqlUserPassword(ticket));
            exampleDb.ExecuteSqlStatement("CREATE TABLE Visitor (VisitorID int PRIMARY KEY, Name nvarchar(50))");
            SetVisitorName(exampleDb, "INSERT INTO Visitor (VisitorID, Name) VALUES (1, @Name)", "Ada Lovelace");
            string before = exampleDb.GetScalar("SELECT Name FROM Visitor WHERE VisitorID = 1");
            allDone &= Show("Backup to " + backupFile, sqlManager.BackupDatabase(db, backupFile, ticket));
            // The name is changed after the backup, so only a working restore brings back the name
            // read before it.
            SetVisitorName(exampleDb, "UPDATE Visitor SET Name = @Name WHERE VisitorID = 1", "Changed after the backup");
            Console.WriteLine("  visitor 1 now: " + exampleDb.GetScalar("SELECT Name FROM Visitor WHERE VisitorID = 1"));
            allDone &= Show("Restore", sqlManager.RestoreDatabase(db, backupFile, sqlManager.GetSqlServerType(ticket), ticket, true));
            string after = exampleDb.GetScalar("SELECT Name FROM Visitor WHERE VisitorID = 1");
            // Requires a non-empty name, so two empty reads do not count as a match.
            allDone &= Show("Found as before the change (" + after + ")", after == before && before.Length > 0);

            CAuditManager audit = new CAuditManager();
            audit.SiteID = 1;
            audit.OperatorID = 1;
            audit.Operation = 141;
            audit.TransactionStatus = 0;
            audit.MoreInfo = "Backup of " + db + " to " + backupFile;
            allDone &= Show("Audit row written", audit.AddTransaction());
            string lastSchedule = sqlManager.GetLastScheduleInfo(ticket);
            // Passes when the last schedule text ends with the MoreInfo just written.
            allDone &= Show("Last backup in the audit trail: " + lastSchedule, lastSchedule.EndsWith(audit.MoreInfo));

            string configFile = Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            int unitType = 0;
            // unitType comes back through ref: 1 means days and any other value means months, as
            // both the label and the count query read it.
            int frequency = sqlManager.GetPurgeFrequencyByDayOrMonth(configFile, "purgeFrequency", "purgeFrequencyUnit", ref unitType, ticket);
            // The count is taken before and after the purge with the same cutoff, to show the rows
            // the purge removed.
            Console.WriteLine("  transactions older than " + frequency + (unitType == 1 ? " days: " : " months: ") + CountTransactionsOlderThan(audit.SqlServices, frequency, unitType));
            allDone &= Show("Purge run", sqlManager.ExecutePurgeByDayOrMonth(frequency, unitType, ticket, 60));
            Console.WriteLine("  transactions older than " + frequency + (unitType == 1 ? " days: " : " months: ") + CountTransactionsOlderThan(audit.SqlServices, frequency, unitType));

            // && stops at the first false, so the delete runs only after KillActiveConnections
            // succeeds.
            allDone &= Show("Delete database " + db, sqlManager.KillActiveConnections(db, ticket) && sqlManager.DeleteDatabase(db, ticket) && !sqlManager.DatabaseExists(db, ticket));
            rc = monitoring.Logout(1, EVVETIATools.eClientType.WindowsClient, EVVETIATools.eWinAppType.DBManagement, ticket);
            // The client's ticket has just been logged out, so the message is looked up with the
            // server's session ticket; the line also shows whether the old ticket is still
            // accepted.
            Console.WriteLine("Logout: " + monitoring.GetMonRetCodesMessage(rc, monitoring.GetServerSessionTicket())
                + ", ticket still valid: " + monitoring.ValidateSessionTicket(ticket));

            // Stops the host's subscriber thread and frees the port before exit.
            hostMonitoring.StopSendToSubscriberThread();
            ChannelServices.UnregisterChannel(channel);
            return allDone ? 0 : 1;
        }

        private static void SetVisitorName(CSqlDbServices database, string sql, string name)
        {
            using (SqlCommand command = new SqlCommand(sql))
            {
                // NVarChar(50) matches the Name column; the command is disposed once
                // ExecuteSqlStatement returns.
                command.Parameters.Add(new SqlParameter("@Name", SqlDbType.NVarChar, 50)).Value = name;
                database.ExecuteSqlStatement(command);
            }
        }

        /// <summary>
        /// A datepart cannot be a parameter, so day or month goes into the SQL text and only the
        /// count is parameterized: frequency 3 with unitType 1 gives DATEADD(day, -3, GETDATE()).
        /// Returns ? when no table comes back.
        /// </summary>
        private static string CountTransactionsOlderThan(CSqlDbServices database, int frequency, int unitType)
        {
            SqlCommand command = new SqlCommand("SELECT COUNT(*) FROM TRANSACTIONS WHERE TRANSACTDATE < DATEADD("
                + (unitType == 1 ? "day" : "month") + ", -@frequency, GETDATE())");
            command.Parameters.Add(new SqlParameter("@frequency", SqlDbType.Int)).Value = frequency;
            DataSet counted = database.ExecuteSqlCommandDS(ref command);
            command.Dispose();
            return counted.Tables.Count > 0 ? counted.Tables[0].Rows[0][0].ToString() : "?";
        }

        /// <summary>
        /// Returns done so callers can write allDone &amp;= Show(...); &amp;= on bool does not
        /// short-circuit, so every later step still runs after a failure.
        /// </summary>
        private static bool Show(string step, bool done)
        {
            Console.WriteLine((done ? "[ok]     " : "[FAILED] ") + step);
            return done;
        }
    }
}
