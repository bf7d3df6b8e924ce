/*
 * Exposes SQL Server administration to the server side. It reports connection settings; creates,
 * deletes, backs up, restores, attaches and detaches databases; schedules backup and purge jobs;
 * runs purges; and keeps purge and backup settings in a config file. Every method except
 * VerifySqlConnection and VerifySqlStartupConnection checks the caller's session ticket with
 * MonitoringManager.ValidateSessionTicket, directly or through the overload it delegates to. It
 * then hands the work to SqlServices or EvvetiaTools inside a try block. A rejected ticket and a
 * failed call give the same neutral result: false, an empty string, SQLServerType.none, 0 or the
 * current time. The class has no fields, so calls share no state beyond what those helpers keep.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Runtime.Remoting;
using EVVETIA.GEN.Tools;
using GenericToolBox;

namespace EVVETIA.GEN.Server.Tools
{
	/// <summary>
	/// Summary description for CSqlDbManager.
	/// </summary>
	#region CSqlDbManager class
	
	public class CSqlDbManager : CMarshalByRefObjectBase 
	{
		#region Constructor
		/// <summary>
		/// Constructor
		/// </summary>
		public CSqlDbManager()
		{
		}
		#endregion

		#region GetSqlServerType
		/// <summary>
		/// Gets the Sql Server type
		/// </summary>
		/// <returns>SQLServerType</returns>
		public EVVETIATools.SQLServerType GetSqlServerType(UInt64 ulSessionTicket)
		{
			// Starts at none, so a rejected ticket or a failed lookup reports none instead of
			// throwing to the caller.
			EVVETIATools.SQLServerType SqlServer = EVVETIATools.SQLServerType.none;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return SqlServer;
			}

			try
			{
				SqlServer = SqlServices.GetSqlServerType();
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetSqlServerType failed: " + err.Message);
				SqlServer = EVVETIATools.SQLServerType.none;
			}
			
			return SqlServer;

		}
		#endregion

		#region GetSqlServerName
		/// <summary>
		/// Returns the server name from SqlServices. An empty string is the only signal for a
		/// rejected ticket or a thrown exception, and the exception message goes to the log.
		/// </summary>
		public string GetSqlServerName(UInt64 ulSessionTicket)
		{
			string SqlServerName = String.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return SqlServerName;
			}

			try
			{
				SqlServerName = SqlServices.GetSqlServerName();
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetSqlServerName failed: " + err.Message);
			}
			
			return SqlServerName;
		}
		#endregion

		#region GetDatabaseName
		/// <summary>
		/// CreateBackupJob, CreateJobBackupKeepLastWeek, CreateJobPurgeTransactions and the short
		/// UpdateDatabase overload also call this to get the database name, so each of them
		/// validates the ticket a second time here.
		/// </summary>
		public string GetDatabaseName(UInt64 ulSessionTicket)
		{
			string DatabaseName = String.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return DatabaseName;
			}

			try
			{
				DatabaseName = SqlServices.GetDbName();
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetDatabaseName failed: " + err.Message);
			}

			return DatabaseName;
		}

		#endregion

		#region GetSqlUserName
		/// <summary>
		/// Same pattern as GetSqlServerName. The result is also placed into the backup and purge
		/// job definitions built further down.
		/// </summary>
		public string GetSqlUserName(UInt64 ulSessionTicket)
		{
			string SqlUserName = String.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return SqlUserName;
			}

			try
			{
				SqlUserName = SqlServices.GetSqlUserName();
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetSqlUserName failed: " + err.Message);
			}

			return SqlUserName;
		}
		#endregion

		#region GetSqlUserPassword
		/// <summary>
		/// Same pattern as the other getters: it returns an empty string on a rejected ticket or a
		/// thrown exception.
		/// </summary>
		public string GetSqlUserPassword(UInt64 ulSessionTicket)
		{
			string SqlUserPassword = String.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return SqlUserPassword;
			}

			try
			{
				SqlUserPassword = SqlServices.GetSqlUserPassword();
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetSqlUserPassword failed: " + err.Message);
			}

			return SqlUserPassword;
		}
		#endregion

		#region VerifySqlConnection
		/// <summary>
		/// Takes no session ticket, so it can be called before a session exists. secondsTimeout is
		/// passed through unchanged, and any exception is logged with its full details and reported
		/// as false.
		/// </summary>
		public bool VerifySqlConnection(int secondsTimeout)
		{
			bool retVal = false;

			try
			{
				if (SqlServices.VerifySqlConnection(secondsTimeout))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("Cannot connect to SQL Server.", err);
			}

			return retVal;
		}
		#endregion

		#region VerifySqlStartupConnection
		/// <summary>
		/// Like VerifySqlConnection, but with no timeout argument and no ticket check.
		/// </summary>
		public bool VerifySqlStartupConnection()
		{
			bool retVal = false;

			try
			{
				if (SqlServices.VerifySqlStartupConnection())
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("Cannot connect to SQL Server.", err);
			}

			return retVal;
		}
		#endregion

		#region GetSqlDirectory
		/// <summary>
		/// Defines the directory that contains EVVETIA related databases
		/// </summary>
		/// <returns>string</returns>
		public string GetSqlDirectory(EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket)
		{
			// Stays empty on failure. CreateJobBackupKeepLastWeek appends "\BACKUP" to whatever
			// this returns, so a failure there yields a bare "\BACKUP" path.
			string SqlDirectory = String.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return SqlDirectory;
			}


			try
			{
				SqlDirectory = SqlServices.GetSqlDirectory(SqlServerType);
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetSqlDirectory failed: " + err.Message);
			}

			return SqlDirectory;
		}
		#endregion

		#region DatabaseExists
		/// <summary>
		/// Returns true if db exists (if connects)
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="ulSessionTicket">Session ticket</param>
		/// <returns>true or false</returns>
		public bool DatabaseExists(string db, UInt64 ulSessionTicket)
		{
			// False covers three cases: a rejected ticket, SqlServices reporting no such database,
			// and an exception during the check.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.DatabaseExists(db))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("DatabaseExists failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region CreateDatabase
		/// <summary>
		/// Creates a database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="datFile">Data file name</param>
		/// <param name="logFile">Log file name</param>
		/// <returns>rue or false</returns>
		public bool CreateDatabase(string db, string datFile, string logFile, UInt64 ulSessionTicket)
		{
			// datFile and logFile go to SqlServices unchanged. The result is true only when
			// SqlServices returns true without throwing.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.CreateDatabase(db, datFile, logFile))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("CreateDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region DeleteDatabase
		/// <summary>
		/// Deletes a database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <returns>True or false</returns>
		public bool DeleteDatabase(string db, UInt64 ulSessionTicket)
		{
			// False is returned for a rejected ticket, a false result from SqlServices, or a
			// logged exception.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.DeleteDatabase(db))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("DeleteDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region BackupDatabase
		/// <summary>
		/// Performs a backup job on a database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="bkpFile">Backup file name</param>
		/// <returns>True or false</returns>
		public bool BackupDatabase(string db, string bkpFile, UInt64 ulSessionTicket)
		{
			// bkpFile is passed unchanged. As in the other wrappers, only the message of an
			// exception is logged.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.BackupDatabase(db, bkpFile))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("BackupDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region RestoreDatabase
		/// <summary>
		/// Performs a restore job to a database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="restoreFile">File that contains the restore data</param>
		/// <returns>True or false</returns>
		public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket)
		{
			// Delegates with clearPool false, so the connection pool is left as it is unless a
			// longer overload is used.
			return RestoreDatabase(db, restoreFile, SqlServerType, ulSessionTicket, false);
		}
		#endregion

		#region RestoreDatabase
		/// <summary>
		/// Performs a restore job to a database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="restoreFile">File that contains the restore data</param>
        /// <param name="clearPool">Should retore clear all connections from connection pool before starting?</param>
		/// <returns>True or false</returns>
		public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket, bool clearPool)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.RestoreDatabase(db, restoreFile, SqlServerType,clearPool))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("RestoreDatabase failed: " + err.Message);
			}

			return retVal;
		}

		/// <summary>
		/// Same as the five-argument overload, but also forwards iCmdTimeOut to the SqlServices
		/// overload that takes a command timeout.
		/// </summary>
		public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket, bool clearPool, int iCmdTimeOut)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.RestoreDatabase(db, restoreFile, SqlServerType,clearPool, iCmdTimeOut))
				{
					retVal = true;
				}

			}

			catch (Exception err)
			{
				LogEvent.LogError("RestoreDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region KillActiveConnections
		/// <summary>
		/// Kills all active connections to the database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <returns>True or false</returns>
		public bool KillActiveConnections(string db, UInt64 ulSessionTicket)
		{
			// Same guard-and-wrap pattern; db is passed unchanged to
			// SqlServices.KillActiveConnections.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.KillActiveConnections(db))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("KillActiveConnections failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region AttachDatabase
		/// <summary>
		/// Attaches a Database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <returns>True or false</returns>
		public bool AttachDatabase(string db, EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket)
		{
			// Attaching also passes the server type to SqlServices; detaching below takes only the
			// name.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.AttachDatabase(db, SqlServerType))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("AttachDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region DetachDatabase
		/// <summary>
		/// Detaches a Database
		/// </summary>
		/// <param name="db">Database name</param>
		/// <returns>True or false</returns>
		public bool DetachDatabase(string db, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.DetachDatabase(db))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("DetachDatabase failed: " + err.Message);
			}

			return retVal;
		}
		#endregion

		#region CleanupDbLogFile
		/// <summary>
		/// Cleans up all unsed space from log file site
		/// </summary>
		/// <param name="db">Database name</param>
		/// <param name="SqlServerType">SQL Server version</param>
		/// <returns>True or false</returns>
		public bool CleanupDbLogFile(string db, EVVETIATools.SQLServerType SqlServerType, UInt64 ulSessionTicket)
		{
			// This overload passes the server type to SqlServices. The two-argument overload below
			// calls the SqlServices variant that takes no type.
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.CleanupDbLogFile(db, SqlServerType))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("CleanupDbLogFile failed: " + err.Message);
			}

			return retVal;
		}

		public bool CleanupDbLogFile(string db, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (SqlServices.CleanupDbLogFile(db))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("CleanupDbLogFile failed: " + err.Message);
			}

			return retVal;
		}
		
		#endregion

		#region GetLastScheduleInfo
		public string GetLastScheduleInfo(UInt64 ulSessionTicket)
		{
			// Starts empty, so a rejected ticket, no matching row and a failed query all return an
			// empty string.
			string schInfo = "";

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return schInfo;
			}

			// The DataSet created here is replaced by the one GetDataSet returns, and the finally
			// block disposes whichever one ds holds at that point.
			DataSet ds = new DataSet();

			// Fixed query: it reads the date and extra-info columns of the newest TRANSACTIONS row
			// with OPERATIONID 141 and TRANSSTATUSID 0.
			string sqlStmt = "SELECT TOP 1 TRANSACTDATE, MOREINFO FROM TRANSACTIONS WHERE (OPERATIONID = 141) AND (TRANSSTATUSID = 0) ORDER BY TRANSACTDATE DESC";

			try
			{
				ds = SqlServices.GetDataSet(sqlStmt);

				// TOP 1 allows at most one row. Zero rows leave schInfo empty.
				if (ds.Tables[0].Rows.Count == 1)
				{
					// The result has the form "<TRANSACTDATE> - <MOREINFO>", with the date
					// rendered by ToString in the current culture.
					schInfo = ds.Tables[0].Rows[0]["TRANSACTDATE"].ToString() + " - " + ds.Tables[0].Rows[0]["MOREINFO"].ToString();
				}

			}

			catch (Exception err)
			{
				LogEvent.LogError("GetLastScheduleInfo failed: " + err.Message);
			}
			finally
			{
				ds.Dispose();
			}

			return schInfo;
		}
		#endregion

		#region CreateBackupJob
		/// <summary>
		/// Creates a backup schedule job
		/// </summary>
		/// <param name="bkpFile">The backup file</param>
		/// <returns>True or false</returns>
		public bool CreateBackupJob(string jobName, string scheduleName, int scheduleType, string bkpFile, string activeStartDate, string activeStartTime, int occursEvery, int daysInWeek, int dayInMonth, string activeEndDate, string activeEndTime, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			// cmd is not executed here. It only collects the parameters, which reach
			// SqlServices.ExecuteStoredProc through EvvetiaTools.LoadSqlParameters.
			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				// GetDatabaseName and GetSqlUserName validate the ticket again. If they fail,
				// empty strings go into @dbName and @userName instead of stopping the call.
				cmd.Parameters.Add(new SqlParameter("@dbName", GetDatabaseName(ulSessionTicket)));
				cmd.Parameters.Add(new SqlParameter("@userName", GetSqlUserName(ulSessionTicket)));
				cmd.Parameters.Add(new SqlParameter("@jobName", jobName));
				cmd.Parameters.Add(new SqlParameter("@schName", scheduleName));
				cmd.Parameters.Add(new SqlParameter("@schType", scheduleType));
				cmd.Parameters.Add(new SqlParameter("@bkpLocation", bkpFile));
				cmd.Parameters.Add(new SqlParameter("@activeStartDate", activeStartDate));
				cmd.Parameters.Add(new SqlParameter("@activeStartTime", activeStartTime));
				cmd.Parameters.Add(new SqlParameter("@occursEvery", occursEvery));
				cmd.Parameters.Add(new SqlParameter("@daysInWeek", daysInWeek));
				cmd.Parameters.Add(new SqlParameter("@dayInMonth", dayInMonth));
				cmd.Parameters.Add(new SqlParameter("@activeEndDate", activeEndDate));
				cmd.Parameters.Add(new SqlParameter("@activeEndTime", activeEndTime));

				// Success means only that ExecuteStoredProc did not throw; the @RETURN_VALUE
				// parameter is not read back here.
				SqlServices.ExecuteStoredProc("[spCreateJobBackup]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("CreateBackupJob failed: " + err.Message);			
			}

			finally
			{
				// Disposing in finally releases the command on both the success path and the
				// failure path.
				if (cmd != null) cmd.Dispose();
			}

			return retVal;

		}
		#endregion


		#region CreateJobBackupKeepLastWeek
		/// <summary>
		/// Creates a backup schedule job
		/// </summary>
		/// <returns>True or false</returns>
		public bool CreateJobBackupKeepLastWeek(EVVETIATools.SQLServerType SqlServerType, string activeTime, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			// Appends the subfolder to the SQL directory, so a directory of D:\Sql gives
			// D:\Sql\BACKUP.
			string bkpDir = GetSqlDirectory(SqlServerType, ulSessionTicket) + "\\BACKUP";
			// Filled positionally. {0} is the database name as it is, {1} the user name and {2}
			// the backup directory inside single-quoted literals, and {3} the active time as an
			// unquoted number.
			string strSQL = "USE {0} EXEC spCreateJobBackupKeepLastWeek '{1}', '{2}', {3}";

			try
			{
				// activeTime must be a plain integer string in invariant format. For example,
				// "1200" parses to 1200, while "12:00" throws FormatException, which is logged and
				// returns false.
				int activeTimeValue = Int32.Parse(activeTime, NumberStyles.Integer, CultureInfo.InvariantCulture);
				// Single quotes in the user name and directory are doubled so each value stays
				// inside its T-SQL literal; for example, ab'c becomes 'ab''c'.
				string createJob = string.Format(strSQL, GetDatabaseName(ulSessionTicket), GetSqlUserName(ulSessionTicket).Replace("'", "''"), bkpDir.Replace("'", "''"), activeTimeValue.ToString(CultureInfo.InvariantCulture));

				// Sent as one batch, so USE switches the database before EXEC runs the procedure.
				SqlServices.ExecuteSqlStatement(createJob);
				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("CreateJobBackupKeepLastWeek failed: " + err.Message);			
			}

			return retVal;

		}
		#endregion

		#region CreateJobPurgeTransactions
		/// <summary>
		/// Creates a transaction purge schedule job
		/// </summary>
		/// <param name="Frequency">Executes how may months after backup</param>
		/// <returns>True or false</returns>
		public bool CreateJobPurgeTransactions(bool enabled, int frequency, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			string strSQL = string.Empty;
			string action = string.Empty;

			// When enabled is false, the PurgeTransactions job is removed from msdb. When it is
			// true, the job is created through spCreateJobPurge. action names the branch for the
			// log message.
			if (!enabled)
			{
				action = "DeleteJobPurgeTransactions";
				// The existence check guards sp_delete_job, so disabling a job that is already
				// absent does not raise an SQL error.
				strSQL = "IF (SELECT COUNT(*) FROM msdb.dbo.sysjobs WHERE name = N'PurgeTransactions') > 0 " +
						 " begin " + 
						 " use msdb " +
						 " exec sp_delete_job @job_name = 'PurgeTransactions' " +
						 " end";
			} 
			
			else
			{
				action = "CreateJobPurgeTransactions";
				// The database name is inserted unquoted and frequency as a bare integer. The user
				// name has its single quotes doubled, as in CreateJobBackupKeepLastWeek.
				strSQL = "USE " + GetDatabaseName(ulSessionTicket) + " EXEC spCreateJobPurge '" + GetSqlUserName(ulSessionTicket).Replace("'", "''") + "', " + frequency.ToString();
			}

			try
			{
				SqlServices.ExecuteSqlStatement(strSQL);
				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError(action + " failed: " + err.Message);			
			}

			return retVal;
		}
		#endregion


		#region UpdateDatabase
		/// <summary>
		/// Executes a script file against a database 
		/// </summary>
		/// <param name="inFile">Input file name</param>
		/// <param name="outFile">Output file name</param>
		/// <returns>True or false</returns>
		public bool UpdateDatabase(string inFile, string outFile, UInt64 ulSessionTicket, ref string outError)
		{
			// Gets the database name through GetDatabaseName. If that fails, the empty name is
			// passed on, and the next overload still validates the ticket.
			return UpdateDatabase(GetDatabaseName(ulSessionTicket), inFile, outFile, ulSessionTicket, ref outError);
		}
		#endregion

		#region UpdateDatabase
		public bool UpdateDatabase(string dbName, string inFile, string outFile, UInt64 ulSessionTicket, ref string outError)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				// outError is passed by ref, so whatever SqlServices stores there reaches the
				// caller even when this returns false.
				if (SqlServices.UpdateDatabase(dbName, inFile, outFile, ref outError))
				{
					retVal = true;
				}
			}

			catch (Exception err)
			{
				// Unlike most methods here, this logs the database name and the full exception
				// rather than only the message.
				LogEvent.LogError("UpdateDatabase failed for " + dbName, err);
			}

			return retVal;
		}

		#endregion

		#region GetDbVersion
		/// <summary>
		/// table and column are passed unchanged to SqlServices. The result is an empty string on
		/// failure.
		/// </summary>
		public string GetDbVersion(string table, string column, UInt64 ulSessionTicket)
		{
			string dbVersion = string.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return dbVersion;
			}

			try
			{
				dbVersion = SqlServices.GetDbVersion(table, column);
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetDbVersion failed: " + err.Message);
			}

			return dbVersion;
		}

		/// <summary>
		/// Adds columnSortBy, which is passed unchanged to the matching SqlServices overload.
		/// </summary>
		public string GetDbVersion(string table, string column, string columnSortBy, UInt64 ulSessionTicket)
		{
			string dbVersion = string.Empty;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return dbVersion;
			}

			try
			{
				dbVersion = SqlServices.GetDbVersion(table, column, columnSortBy);
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetDbVersion failed: " + err.Message);
			}

			return dbVersion;
		}
		#endregion

		#region GetPurgeFrequencyByDayOrMonth
		/// <summary>
		/// Reads a purge count and its unit from configFile. It returns the count, with 0 for a
		/// missing setting or any failure, and sets PurgeUnitType to 0 for MONTH or 1 for DAY,
		/// compared case-insensitively. For example, value "3" with unit "day" returns 3 and sets
		/// PurgeUnitType to 1, while unit "week" returns 0.
		/// </summary>
		public int	GetPurgeFrequencyByDayOrMonth(string configFile,string keyPurgeFrequencyVal, string keyPurgeFrequencyUnit, ref int PurgeUnitType, UInt64 ulSessionTicket)
		{
			int retVal = 0;

			try
			{
				// Reset before the ticket check, so every early return and the catch leave
				// PurgeUnitType at 0.
				PurgeUnitType = 0;
				if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
				{
					return 0;
				}
				string PurgeVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, keyPurgeFrequencyVal);

				if (PurgeVal.Length == 0)
				{
					return 0;
				}
				// A non-numeric value throws here, and the bare catch turns it into 0 without
				// logging.
				retVal = System.Convert.ToInt32(PurgeVal);
				PurgeVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, keyPurgeFrequencyUnit);
				// ToUpper uses the current culture, and CompareTo(...) == 0 acts as an equality
				// test. An unknown unit returns 0 even though a count was read.
				if (PurgeVal.ToUpper().CompareTo("MONTH") == 0)
				{
					PurgeUnitType = 0;
				}
				else if (PurgeVal.ToUpper().CompareTo("DAY") == 0)
				{
					PurgeUnitType = 1;
				}
				else
				{
					return 0;
				}
			}

			catch
			{
				return 0;
			}

			return retVal;
		}
		#endregion

		#region GetPurgeFrequency
		/// <summary>
		/// A missing or empty value gives 0, and a value that is not an integer gives 6. For
		/// example, "4" gives 4 and "abc" gives 6. An exception while reading the file is logged
		/// and gives 0.
		/// </summary>
		public int GetPurgeFrequency(string configFile, string key, UInt64 ulSessionTicket)
		{
			int frequency = 0;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return frequency;
			}

			try
			{
				string freq = EvvetiaTools.GetKeyValueFromConfigFile(configFile, key);

				if (freq != String.Empty)
				{
					// The inner try keeps a badly formatted number (6) apart from a failure to
					// read the config (0).
					try
					{
						frequency = System.Convert.ToInt32(freq);
					}
				
					catch
					{
						frequency = 6;
					}
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetPurgeFrequency failed.", err);
			}

			return frequency;
		}
		#endregion

		#region SetPurgeFrequencyByDayOrMonth
		/// <summary>
		/// Uses an inverted flag: retVal true means a failure has been found. Each later step runs
		/// only while it is still false, and the method returns its negation.
		/// </summary>
		public bool	SetPurgeFrequencyByDayOrMonth(string configFile,string strValueKey, string strUnitKey,  int unitType, int noUnits, UInt64 ulSessionTicket)
		{
			bool retVal = false;
			string strNoUnits = string.Empty;

			try
			{
				// A rejected ticket counts as a failure, so nothing is written and the method
				// returns false.
				if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
				{
					retVal = true;
				}

				if (retVal == false)
				{
					// Both key names must be non-empty. A null key throws here and is caught as a
					// failure.
					if ((strValueKey.Length <= 0) || (strUnitKey.Length <= 0))
					{
						retVal = true;
					}
				}
				

				if (retVal == false)
				{
					// unitType 0 allows 0 to 12 months and 1 allows 0 to 365 days; any other type
					// fails. For example, unitType 1 with noUnits 400 returns false and writes
					// nothing.
					switch (unitType)
					{
						case 0:	// Month
							strNoUnits = "month";
							if (noUnits >= 0 && noUnits <= 12)
							{}
							else
							{
								retVal = true;
							}
							break;
						case 1:	// Day
							strNoUnits = "day";
							if (noUnits >= 0 && noUnits <= 365)
							{}
							else
							{
								retVal = true;
							}
							break;
						default:
							// Bad argument
							retVal = true;
							break;
					}
				}
				if (retVal == false)
				{
					// Zero deletes both keys instead of storing 0.
					if (noUnits == 0)
					{
						EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, strValueKey);
						EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, strUnitKey);
					}

					else
					{
						// Otherwise the count and the lowercase unit word are written, for example
						// "30" and "day". GetPurgeFrequencyByDayOrMonth upper-cases the unit
						// before comparing.
						EvvetiaTools.WriteAppSettingsInConfigFile(configFile, strValueKey, noUnits.ToString());
						EvvetiaTools.WriteAppSettingsInConfigFile(configFile, strUnitKey, strNoUnits);
					}
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("SetPurgeFrequency failed.", err);
				// An exception is logged and also marks failure, so the method returns false.
				retVal = true;
			}

			return (!retVal);
		}
		#endregion

		#region SetPurgeFrequency
		/// <summary>
		/// Single-key variant with no range check: 0 deletes the key, and any other value,
		/// including a negative one, is written as text.
		/// </summary>
		public bool SetPurgeFrequency(string configFile, string key, int noMonths, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				if (noMonths == 0)
				{
					EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, key);
				}

				else
				{
					EvvetiaTools.WriteAppSettingsInConfigFile(configFile, key, noMonths.ToString());
				}

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("SetPurgeFrequency failed.", err);
			}
			return retVal;
		}
		#endregion

		#region ExecutePurge
		public bool ExecutePurge(int noMonths, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int ,4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@frequency", noMonths));            

				SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecutePurgeTransactions failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion

		#region ExecutePurge
		/// <summary>
		/// Same as the two-argument overload, except that iCmdTimeOut is stored as CommandTimeout
		/// on cmd, the object handed to LoadSqlParameters.
		/// </summary>
		public bool ExecutePurge(int noMonths, UInt64 ulSessionTicket, int iCmdTimeOut)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.CommandTimeout = iCmdTimeOut;
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int ,4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@frequency", noMonths));            

				SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecutePurgeTransactions failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion

		#region ExecutePurgeByDayOrMonth
		public bool ExecutePurgeByDayOrMonth(int noUnits, int UnitType,UInt64 ulSessionTicket, int iCmdTimeOut)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.CommandTimeout = iCmdTimeOut;
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int ,4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@frequency", noUnits));
				cmd.Parameters.Add(new SqlParameter("@unitType", UnitType));

				SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecutePurgeTransactions failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion

		#region GetActiveTimeBackupKeepLastWeek
		public DateTime GetActiveTimeBackupKeepLastWeek(string configFile, string key, UInt64 ulSessionTicket)
		{
			// DateTime.Now is the fallback for a rejected ticket, a missing key, an unparseable
			// value or a read error, so every path returns a usable time.
			DateTime timeValue = DateTime.Now;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return timeValue;
			}

			try
			{
				string t = EvvetiaTools.GetKeyValueFromConfigFile(configFile, key);

				if (t != String.Empty)
				{
					try
					{
						// Convert.ToDateTime parses with the current culture. A time-only string,
						// like the one SetActiveTimeBackupKeepLastWeek writes, is given today's
						// date.
						timeValue = System.Convert.ToDateTime(t);
					}
				
					catch
					{
						timeValue = DateTime.Now;
					}
				}
			}

			catch (Exception err)
			{
				LogEvent.LogError("GetActiveTimeBackupKeepLastWeek failed.", err);
			}

			return timeValue;
		}
		#endregion

		#region SetActiveTimeBackupKeepLastWeek
		public bool SetActiveTimeBackupKeepLastWeek(string configFile, string key, DateTime activeTime, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			try
			{
				// Stores only the short time in the current culture's format, for example 14:30 or
				// 2:30 PM, so the date and seconds are dropped.
				EvvetiaTools.WriteAppSettingsInConfigFile(configFile, key, activeTime.ToShortTimeString());

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("SetActiveTimeBackupKeepLastWeek failed.", err);
			}

			return retVal;
		}
		#endregion

		#region ExecuteBackupKeepLastWeek
		public bool ExecuteBackupKeepLastWeek(string bkpLocation, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int , 4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@file", bkpLocation));            

				SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion

		#region ExecuteBackupKeepLastWeek
		public bool ExecuteBackupKeepLastWeek(string dbName, string bkpLocation, UInt64 ulSessionTicket)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int , 4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@dbname", dbName));
				cmd.Parameters.Add(new SqlParameter("@file", bkpLocation));            

				SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion


		#region ExecuteBackupKeepLastWeek
		/// <summary>
		/// Same as the two-argument overload, with iCmdTimeOut set as CommandTimeout on the command
		/// before its parameters are handed over.
		/// </summary>
		public bool ExecuteBackupKeepLastWeek(string bkpLocation, UInt64 ulSessionTicket, int iCmdTimeOut)
		{
			bool retVal = false;

			if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
			{
				return retVal;
			}

			SqlCommand cmd = new SqlCommand();

			try
			{
				// Add the parameters
				cmd.CommandTimeout = iCmdTimeOut;
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int , 4, ParameterDirection.ReturnValue, false, ((System.Byte)(0)), ((System.Byte)(0)), "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@file", bkpLocation));
				
				SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(cmd));

				retVal = true;
			}

			catch (Exception err)
			{
				LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", err);			
			}

			finally
			{
				cmd.Dispose();
			}

			return retVal;

		}
		#endregion

	}

	#endregion
}
