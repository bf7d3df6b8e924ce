using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using EVVETIA.GEN.Tools;

namespace EVVETIA.GEN.Server.Tools
{
	/// <summary>
	/// An instance settles its settings once, in the constructor; later calls read those fields,
	/// and only SetSqlConnectionString and the five-argument RestoreDatabase change them
	/// afterwards.
	/// </summary>
	public class CSqlDbServices
	{
		#region CLASS MEMBERS
		
		/// <summary>
		/// Overwritten on every GetSqlServerType call, so it holds only the last mapped result.
		/// </summary>
		private EVVETIATools.SQLServerType sqlServerType;
		protected LogMessages LogEvent;
		private EVVETIATools m_tools;
		private Encryptor crypto;

		private AppSettingsReader readCfg;

		/// <summary>
		/// Read and set only by the two VerifySqlStartupConnection overloads; once either has
		/// logged a failure, later failures of both go unlogged for this instance, because nothing
		/// resets it.
		/// </summary>
		private bool bErrorLogged = false;
		/// <summary>
		/// Built by SetSqlConnectionString during construction; ExecuteSqlCommand and
		/// ExecuteSqlCommandDS return early without touching the database while it is empty.
		/// </summary>
		private string sConn = string.Empty;
		private string serverName = string.Empty;
		private string serverType = string.Empty;
		private string dbName = string.Empty;
		private string userName = string.Empty;
		private string userPass = string.Empty;
		private string computerName = string.Empty;
		/// <summary>
		/// Fallback name for LogMessages, kept when the hostAppName setting is missing or empty.
		/// </summary>
		private string appName = "SYMELOR";
		/// <summary>
		/// Command timeout in seconds for nearly every command; the constructors raise configured
		/// values below 30 to 30, and the five-argument RestoreDatabase can raise it for the rest
		/// of the instance's life.
		/// </summary>
		private int sqlTimeout = 30; 
		/// <summary>
		/// Connection timeout in seconds, used only by the VerifySqlStartupConnection overloads;
		/// configured values below 5 are raised to 5.
		/// </summary>
		private int sqlTimeoutConnection = 5; 
		/// <summary>
		/// Scratch value for the hostAppName lookup in the constructors.
		/// </summary>
		private string val = string.Empty;
		private string strMsgToLogger = string.Empty;

		#endregion

		/// <summary>
		/// Assigning this property is how the class logs: the setter keeps the text and hands it to
		/// LogEvent.LogMessage, and the getter returns the last text logged this way.
		/// </summary>
		private string LogMsgToLogger
		{
			set
			{
				strMsgToLogger = value;
				LogEvent.LogMessage(strMsgToLogger);
			}
			get
			{
				return strMsgToLogger;
			}
		}

		#region CONSTRUCTORS
		//-------------------------------------------------------------------
		public CSqlDbServices()
		{
			// AppSettingsReader.GetValue throws when a key is absent, so a missing required key
			// jumps to the outer catch, which restores only the timeout and server-type defaults;
			// fields not yet read keep their empty initial values.
			try
			{
				m_tools = new EVVETIATools();
				crypto = new Encryptor();
				readCfg = new AppSettingsReader();
				
				try
				{
					// hostAppName is optional; a missing key throws here and is swallowed so the
					// default name stays.
					val = (string)readCfg.GetValue("hostAppName",typeof(string));
				}
				catch
				{
					val = string.Empty;
				}
				if (val != string.Empty)
				{
					appName = val;
				}

				// Created only after the application name is known, so every later log entry
				// carries that name.
				LogEvent = new LogMessages(appName);

				try
				{
					// When hostComputerName is missing, the lookup falls back to the loopback
					// address instead of failing the constructor.
					computerName = m_tools.GetComputerName((string)readCfg.GetValue("hostComputerName", typeof(string)));
				}
				catch
				{
					computerName = m_tools.GetComputerName("127.0.0.1");
				}
				
				// These four keys are required: any of them missing sends control to the outer
				// catch and leaves the remaining fields empty.
				serverName = (string)readCfg.GetValue("sqlServerName", typeof(string));
				dbName = (string)readCfg.GetValue("sqlDatabaseName", typeof(string));
				userName = (string)readCfg.GetValue("sqlUserName", typeof(string));
				userPass = (string)readCfg.GetValue("sqlUserPassword", typeof(string));

				// Optional keys are checked with IsAppSettingsKeyExists first so their absence
				// does not throw; a present but non-numeric value still throws in GetValue and
				// ends in the outer catch. Example: a setting of 10 is raised to 30, while 120 is
				// kept.
				if (!m_tools.IsAppSettingsKeyExists("sqlTimeout"))
                {
                    sqlTimeout = 30;
				}
				else
				{
					sqlTimeout = (int)readCfg.GetValue("sqlTimeout",typeof(int));
					//SP's SqlTimeout minimum value is 30 
					if (sqlTimeout < 30)
					{
						sqlTimeout = 30;
					}
				}

				// Same pattern for the connection timeout: absent gives 5, a setting of 2 is
				// raised to 5, a setting of 15 is kept.
				if (!m_tools.IsAppSettingsKeyExists("sqlTimeoutConnectionSeconds"))
				{
					sqlTimeoutConnection = 5;
				}
				else
				{
					sqlTimeoutConnection = (int)readCfg.GetValue("sqlTimeoutConnectionSeconds",typeof(int));
					if (sqlTimeoutConnection < 5)
					{
						sqlTimeoutConnection = 5;
					}
				}

				// Only the exact text "SQL2000" changes behaviour later (see GetSqlServerType);
				// any other value, including the default, selects the SQLServer2005 paths.
				if (!m_tools.IsAppSettingsKeyExists("sqlServerType"))
				{
					serverType = "SQL2005";
				}
				else
				{
					serverType = (string)readCfg.GetValue("sqlServerType", typeof(string)); ;
				}			
			}
			catch
			{
				// Reached when a required key is missing or a value cannot be converted; the
				// values already read stay in place.
				sqlTimeout = 30;
				sqlTimeoutConnection = 5;
				serverType = "SQL2005";
				//cannot log here
			}
			finally
			{
				// Runs even after a failed read, so sConn is always built, possibly from empty
				// server, database or login fields.
				SetSqlConnectionString();
			}
		}		

		//-------------------------------------------------------------------
		public CSqlDbServices(string sqlServerName, string sqlDbName, string sqlUserName, string sqlUserPassword)
		{
			// Same steps as the parameterless constructor, except that server, database, user and
			// password come from the arguments; the timeouts and server type are still read from
			// the settings.
			try
			{
				m_tools = new EVVETIATools();
				crypto = new Encryptor();
				readCfg = new AppSettingsReader();
				
				try
				{
					val = (string)readCfg.GetValue("hostAppName",typeof(string));
				}
				catch
				{
					val = string.Empty;
				}
				if (val != string.Empty)
				{
					appName = val;
				}

				LogEvent = new LogMessages(appName);

				try
				{
					computerName = m_tools.GetComputerName((string)readCfg.GetValue("hostComputerName", typeof(string)));
				}
				catch
				{
					computerName = m_tools.GetComputerName("127.0.0.1");
				}
				
				// Stored as given; if the connection probe in SetSqlConnectionString fails, the
				// user name and password may be replaced by their decrypted forms.
				serverName = sqlServerName;
				dbName = sqlDbName;
				userName = sqlUserName;
				userPass = sqlUserPassword;

				if (!m_tools.IsAppSettingsKeyExists("sqlTimeout"))
                {
                    sqlTimeout = 30;
				}
				else
				{
					sqlTimeout = (int)readCfg.GetValue("sqlTimeout",typeof(int));
					//SP's SqlTimeout minimum value is 30 
					if (sqlTimeout < 30)
					{
						sqlTimeout = 30;
					}
				}

				if (!m_tools.IsAppSettingsKeyExists("sqlTimeoutConnectionSeconds"))
				{
					sqlTimeoutConnection = 5;
				}
				else
				{
					sqlTimeoutConnection = (int)readCfg.GetValue("sqlTimeoutConnectionSeconds",typeof(int));
					if (sqlTimeoutConnection < 5)
					{
						sqlTimeoutConnection = 5;
					}
				}

				if (!m_tools.IsAppSettingsKeyExists("sqlServerType"))
				{
					serverType = "SQL2005";
				}
				else
				{
					serverType = (string)readCfg.GetValue("sqlServerType", typeof(string)); ;
				}			
			}
			catch
			{
				sqlTimeout = 30;
				sqlTimeoutConnection = 5;
				serverType = "SQL2005";
				//cannot log here
			}
			finally
			{
				SetSqlConnectionString();
			}
		}		
		#endregion

		#region PRIVATE MEMBERS

		// =======================================================
		// Create Command.parameters list out of SQL DataTable
		// =======================================================
		private bool CreateSQLParametersList(ref DataTable dataParamTable, ref System.Collections.Hashtable paramsList, ref SqlParameter[] arrCmdParams)
		{
			// Fills arrCmdParams with slot 0 for @RETURN_VALUE and then one slot per schema row,
			// in row order. It returns false and logs when the table is missing, a row names a key
			// absent from paramsList, or a mode or data type is not in the lists below;
			// exceptions, such as a failed conversion, leave the method through the rethrow.
			try
			{
				if (Equals(dataParamTable, null))
				{
					LogMsgToLogger = "Invalid dataParamTable";
					return false;
				}

				DataRowCollection paramRows = dataParamTable.Rows;
				// A procedure with no rows leaves arrCmdParams as the caller passed it (null from
				// QueryByStoredProc), so the procedure is then called with no parameters at all.
				if (paramRows.Count == 0)
				{
					return true;
				}

				// One extra slot for the return value: three schema rows give an array of four.
				int numParams = paramRows.Count + 1;  //Num of params to be sent to SP
				arrCmdParams = new SqlParameter[numParams];

				SqlParameter spParam = null;
				Type paramType = null;

				string paramName = "@RETURN_VALUE";
				int i=0;

				//check for mandatory parameter
				if(!paramsList.ContainsKey(paramName))
				{
					paramsList[paramName] = 0;
				}

				// The CLR type of the hashtable's @RETURN_VALUE entry picks the SQL type of slot
				// 0: Int32 gives Int, Boolean gives Bit, String gives NVarChar(255), Int64 gives
				// BigInt, and anything else fails the whole build.
				paramType = paramsList[paramName].GetType();
				if(paramType.FullName.Equals("System.Int32"))
				{
					spParam = new SqlParameter(paramName, SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, 0, 0, string.Empty, DataRowVersion.Current, null);
					arrCmdParams.SetValue(spParam, i);
					arrCmdParams[i].Value = Convert.ToInt32(paramsList[paramName]);
				}
				else if(paramType.FullName.Equals("System.Boolean"))
				{
					spParam = new SqlParameter(paramName, SqlDbType.Bit, 4, ParameterDirection.ReturnValue, false, 0, 0, string.Empty, DataRowVersion.Current, null);
					arrCmdParams.SetValue(spParam, i);
					arrCmdParams[i].Value = Convert.ToBoolean(paramsList[paramName]);
				}
				else if(paramType.FullName.Equals("System.String"))
				{
					spParam = new SqlParameter(paramName, SqlDbType.NVarChar, 255, ParameterDirection.ReturnValue, false, 0, 0, string.Empty, DataRowVersion.Current, null);
					arrCmdParams.SetValue(spParam, i);
					arrCmdParams[i].Value = Convert.ToString(paramsList[paramName]);
				}
				else if(paramType.FullName.Equals("System.Int64"))
				{
					spParam = new SqlParameter(paramName, SqlDbType.BigInt, 8, ParameterDirection.ReturnValue, false, 0, 0, string.Empty, DataRowVersion.Current, null);
					arrCmdParams.SetValue(spParam, i);
					arrCmdParams[i].Value = Convert.ToInt64(paramsList[paramName]);
				}
				else
				{
					LogMsgToLogger = "CreateSQLParametersList() -> Unknown parameter type " + paramType.FullName;
					return false;
				}

				i++;

				//get params from SP
				string strParameterMode = string.Empty;
				ParameterDirection pd;
				string strParameterDataType = string.Empty;
				SqlDbType dt;
				int lenParam;

				// Each PARAMETER_NAME, which INFORMATION_SCHEMA.PARAMETERS stores with its leading
				// @, must exist as a key in paramsList under the hashtable's own key comparison;
				// the first missing one ends the method with false.
				foreach(DataRow paramRow in paramRows)
				{
					paramName = Convert.ToString(paramRow["PARAMETER_NAME"]);
					if(!paramsList.ContainsKey(paramName))
					{
						LogMsgToLogger = "Parameter " + paramName + " not found in Hashtable";
						return false;
					}
					
					// Modes are compared exactly and case-sensitively; a mode outside IN, OUT and
					// INOUT fails the build.
					strParameterMode = Convert.ToString(paramRow["PARAMETER_MODE"]);
					// ReturnValue is only an initial value; every path that continues past the
					// checks below overwrites it.
					pd = ParameterDirection.ReturnValue;
					if(String.Equals(strParameterMode, "IN"))
					{
						pd = ParameterDirection.Input;
					}
					else if(String.Equals(strParameterMode, "OUT"))
					{
						pd = ParameterDirection.Output;
					}
					else if(String.Equals(strParameterMode, "INOUT"))
					{
						pd = ParameterDirection.InputOutput;
					}
					else
					{
						LogMsgToLogger = "CreateSQLParametersList() -> Unknown parameter direction ";
						return false;
					}

					strParameterDataType = Convert.ToString(paramRow["DATA_TYPE"]);
					// Variant is likewise only an initial value; each accepted DATA_TYPE
					// overwrites it, and an unlisted type such as money or uniqueidentifier makes
					// the method return false.
					dt = SqlDbType.Variant;
					if( String.Equals(strParameterDataType, "nvarchar"))
					{
						dt = SqlDbType.NVarChar;
					}
					else if( String.Equals(strParameterDataType, "varchar"))
					{
						dt = SqlDbType.VarChar;
					}
					else if( String.Equals(strParameterDataType, "int"))
					{
						dt = SqlDbType.Int;
					}
					else if( String.Equals(strParameterDataType, "smallint"))
					{
						dt = SqlDbType.SmallInt;
					}
					else if( String.Equals(strParameterDataType, "bit"))
					{
						dt = SqlDbType.Bit;
					}
					else if( String.Equals(strParameterDataType, "float"))
					{
						dt = SqlDbType.Float;
					}
					else if( String.Equals(strParameterDataType, "tinyint"))
					{
						dt = SqlDbType.TinyInt;
					}
					else if( String.Equals(strParameterDataType, "datetime"))
					{
						dt = SqlDbType.DateTime;
					}
					else if( String.Equals(strParameterDataType, "smalldatetime"))
					{
						dt = SqlDbType.SmallDateTime;
					}
					else if( String.Equals(strParameterDataType, "bigint"))
					{
						dt = SqlDbType.BigInt;
					}
					else if( String.Equals(strParameterDataType, "ntext"))
					{
						dt = SqlDbType.NText;
					}
					else if( String.Equals(strParameterDataType, "decimal"))
					{
						dt = SqlDbType.Decimal;
					}
					else if( String.Equals(strParameterDataType, "binary"))
					{
						dt = SqlDbType.Binary;
					}
					else if( String.Equals(strParameterDataType, "varbinary"))
					{
						dt = SqlDbType.VarBinary;
					}
					else
					{
						LogMsgToLogger = "CreateSQLParametersList() -> Unknown parameter type ";
						return false;
					}

					// The size comes from the column that fits the type: nvarchar(50) gives 50
					// from CHARACTER_MAXIMUM_LENGTH, datetime takes DATETIME_PRECISION, bit is
					// fixed at 2, and int takes NUMERIC_PRECISION. A DBNull in the chosen column
					// makes Convert.ToInt32 throw, and the exception propagates to the caller.
					lenParam = 0;
					if( String.Equals(strParameterDataType, "nvarchar") || String.Equals(strParameterDataType, "varchar") ||
						String.Equals(strParameterDataType, "ntext") || String.Equals(strParameterDataType, "binary") ||
						String.Equals(strParameterDataType, "varbinary"))
					{
						lenParam = Convert.ToInt32(paramRow["CHARACTER_MAXIMUM_LENGTH"]);
					}
					else if( String.Equals(strParameterDataType, "smalldatetime") ||
						String.Equals(strParameterDataType, "datetime") )
					{
						lenParam = Convert.ToInt32(paramRow["DATETIME_PRECISION"]);;
					}
					else if( String.Equals(strParameterDataType, "bit"))
					{
						lenParam = 2;
					}
					else
					{
						lenParam = Convert.ToInt32(paramRow["NUMERIC_PRECISION"]);
					}

					// The value is set separately below, after the type checks.
					spParam = new SqlParameter(paramName, dt, lenParam, pd, false, 0, 0, string.Empty, DataRowVersion.Current, null);
					arrCmdParams.SetValue(spParam, i);
					
					//Check parameter differences (type)
					if (paramsList[paramName].GetType().Name=="String")
					{
						string pValue = Convert.ToString(paramsList[paramName]);
						if  ( (arrCmdParams[i].DbType != DbType.AnsiString)            &&
							(arrCmdParams[i].DbType != DbType.AnsiStringFixedLength) &&
							(arrCmdParams[i].DbType != DbType.String)                &&
							(arrCmdParams[i].DbType != DbType.StringFixedLength)     &&     
							(pValue.Trim() == string.Empty)           
							) 
						{
							LogMsgToLogger = "Invalid parameter type " + paramName;
							return false;							
						}
					}

					// DBNull passes through untouched, integer SQL types get a converted value
					// (the string "42" becomes 42 for Int32), and all other types receive the
					// hashtable value as it stands.
					if (paramsList[paramName].GetType().Name=="DBNull")
						arrCmdParams[i].Value = paramsList[paramName];
					else if (arrCmdParams[i].DbType == DbType.Int32)	
						arrCmdParams[i].Value = Convert.ToInt32(paramsList[paramName]);
					else if (arrCmdParams[i].DbType == DbType.Int64)	
						arrCmdParams[i].Value = Convert.ToInt64(paramsList[paramName]);
					else if (arrCmdParams[i].DbType == DbType.Int16)	
						arrCmdParams[i].Value = Convert.ToInt16(paramsList[paramName]);
					else
						arrCmdParams[i].Value = paramsList[paramName];
					
					// Advancing after each row keeps slot i + 1 aligned with row i.
					i++;
				}

				return true;
			}
			catch (Exception e)
			{
				throw e;
			}
		}

		// =======================================================
		// Retrieve parameters of the Stored Procedure
		// =======================================================
		private DataTable GetTableStoredProcParameters(string strStoredProc)
		{
			// Returns the parameter rows of the named procedure. When the query yields no table,
			// the empty DataTable created here is returned, and CreateSQLParametersList then
			// treats the procedure as one with no parameters.
			DataSet dsSPInfo = null;
			DataTable dtParam = new DataTable();

			//Query to the INFORMATION_SCHEMA database
			string				strSQL;
			// SPECIFIC_NAME holds the bare procedure name, so strStoredProc must be given without
			// schema or brackets for rows to match; quotes inside it are doubled by
			// EscapeSqlLiteral before it is placed in the literal.
			strSQL = "SELECT ORDINAL_POSITION,\r\n\t\t\t\t\t\t\t\t\tPARAMETER_MODE,\r\n\t\t\t\t\t\t\t\t\tIS_RESULT,\r\n\t\t\t\t\t\t\t\t\tPARAMETER_NAME,\r\n\t\t\t\t\t\t\t\t\tDATA_TYPE,\r\n\t\t\t\t\t\t\t\t\tCHARACTER_MAXIMUM_LENGTH,\r\n\t\t\t\t\t\t\t\t\tNUMERIC_PRECISION,\r\n                                    DATETIME_PRECISION\r\n\t\t\t\t\t\t\t\t\tFROM INFORMATION_SCHEMA.PARAMETERS \r\n\t\t\t\t\t\t\t\t\tWHERE SPECIFIC_NAME = '" + EscapeSqlLiteral(strStoredProc) + "'";
            
			try
			{
				// GetDataSet catches and logs its own errors, returning a DataSet with or without
				// tables.
				dsSPInfo = GetDataSet(strSQL);
			}
			catch (SqlException ex)
			{
				string errMsg="";

				for (int i=0;i<ex.Errors.Count;i++)
				{
					errMsg+= ex.Errors[i].Message + Environment.NewLine;
				}

				LogMsgToLogger = " Database Error: " + errMsg;
				return null;
			}

			if(dsSPInfo != null && dsSPInfo.Tables.Count > 0)
			{
				dtParam = dsSPInfo.Tables[0];
			}

			return dtParam;
		}

		private void SetSqlConnectionString()
		{
			// Builds sConn for SQL authentication and opens a connection once as a probe. If the
			// probe fails, the stored user name and password are passed through the Encryptor;
			// each is replaced only when decryption yields a non-empty string, and sConn is
			// rebuilt only when both are then non-empty. Decryption errors are swallowed, leaving
			// the first string in place.
			SqlConnection sqlConn = null;
			try
			{
				sConn = "Password=" + userPass
					+ ";Persist Security Info=True;User ID=" + userName
					+ ";Initial Catalog=" + dbName
					+ ";Data Source=" + serverName;

				// The probe carries no Connection Timeout, so SqlConnection's default applies, and
				// construction can block for that long when the server is unreachable.
				sqlConn = new SqlConnection(sConn);
				sqlConn.Open();

			}
			catch
			{
				string _userName = string.Empty;
				string _userPass = string.Empty;
				try
				{
					//maybe the username and password are encrypted??? check if password is encrypted
					_userName = crypto.decryptToString(userName);
					if (!string.IsNullOrEmpty(_userName))
					{
						// The decrypted values overwrite the fields themselves, so the getters,
						// the master-database connections and the verification methods all use
						// them from then on.
						userName = _userName;
					}

					_userPass = crypto.decryptToString(userPass);
					if (!string.IsNullOrEmpty(_userPass))
					{
						userPass = _userPass;
					}

					if (!string.IsNullOrEmpty(userName) && !string.IsNullOrEmpty(userPass))
					{
						sConn = "Password=" + userPass
							+ ";Persist Security Info=True;User ID=" + userName
							+ ";Initial Catalog=" + dbName
							+ ";Data Source=" + serverName;
					}
				}
				catch
				{

				}
			}
			finally
			{
				// The probe connection exists only for the check; it is closed and disposed here
				// so construction leaves no open connection.
				if(sqlConn != null)
				{
					if(Equals(sqlConn.State, ConnectionState.Open))
					{
						sqlConn.Close();
					}
					sqlConn.Dispose();
				}
			}
		}

		/// <summary>
		/// Returns an unopened connection on sConn; each caller opens and disposes it.
		/// </summary>
		private SqlConnection ConnectToSqlDb()
		{
			return new SqlConnection(sConn);
		}

		/// <summary>
		/// Same login as sConn but with master as the initial catalog, for queries on server-level
		/// catalog views.
		/// </summary>
		private SqlConnection ConnectToSqlMasterDb()
		{
			string strMasterConn = "Password=" + userPass
				+ ";Persist Security Info=True;User ID=" + userName
				+ ";Initial Catalog=master; Data Source=" + serverName;
			
			return new SqlConnection(strMasterConn);
		}

		// Doubles single quotes so the value can be placed inside a SQL string literal
		// Adds to the command a copy of each parameter of the given one: name, type, size, direction and value.
		private static void CopyParameters(SqlCommand source, SqlCommand target)
		{
			// Fresh SqlParameter objects are built because one parameter cannot sit in two command
			// parameter collections at once; precision and scale are dropped to 0 and the source
			// version is Default.
			for(int i=0; i<source.Parameters.Count; i++)
			{
				target.Parameters.Add(new SqlParameter(
					source.Parameters[i].ParameterName, source.Parameters[i].SqlDbType,
					source.Parameters[i].Size, source.Parameters[i].Direction,
					false, 0, 0,
					string.Empty, DataRowVersion.Default,
					source.Parameters[i].Value));
			}
		}

		/// <summary>
		/// Only for text placed between single quotes: "O'Brien" becomes "O''Brien", and null
		/// becomes an empty string.
		/// </summary>
		private static string EscapeSqlLiteral(string value)
		{
			if (value == null)
			{
				return string.Empty;
			}
			return value.Replace("'", "''");
		}

		// Encloses a name in brackets so it can be used as a SQL identifier
		private static string QuoteSqlIdentifier(string value)
		{
			if (value == null)
			{
				value = string.Empty;
			}
			// "my]db" becomes "[my]]db]"; a null name becomes "[]".
			return "[" + value.Replace("]", "]]") + "]";
		}

		#endregion
		
		#region PUBLIC METHODS

		/// <summary>
		/// QueryByStoredProc - This method executes a StoredProc (with updates, if needed).
		/// It queries a database with the stored procedure given in the query string. Any 
		/// parameters it requires are given in the paremeter hashtable. The stored procedure 
		/// can make modifications to the parameter values, which will be updated into the hash list
		/// given as a parameter. The stored procedure can return numerous rows in a dataset, so
		/// it is an ideal method to use for queries.
		/// </summary>
		/// <remarks>
		/// Usage:
		/// DataSet m_dataSet = QueryByStoredProc("myStoredProcName", dbname, ref myHash) 
		/// add dbname..myStoredProcName to your database
		/// </remarks>
		/// <param name="strStoredProc">Name of Stored Procedure (ie "sp_myProc")</param>
		/// <returns>Populated DataSet or null on error</returns>
		public DataSet QueryByStoredProc(string strStoredProc, string strDbName, ref System.Collections.Hashtable paramsList)
		{
			// Starts as an empty DataSet, which is what the caller gets back when a SqlException
			// is caught below; null is returned instead when the parameter list cannot be read or
			// built.
			DataSet dsResults = new DataSet();

			try
			{
				// strDbName is used only in the error message below; the query runs in the
				// database of sConn.
				DataTable dtParam = GetTableStoredProcParameters(strStoredProc);

				if (Equals(dtParam, null))  //Procedure EXISTS?
				{
					string strMessage = "Invalid dataParamTable";
					LogMsgToLogger = strMessage;
					return null;
				}

				SqlParameter[] arrSQLParameters = null;
				if (!CreateSQLParametersList(ref dtParam, ref paramsList, ref arrSQLParameters ))
				{
					string strMessage = "CreateSQLParametersList() failed";
					LogMsgToLogger = strMessage;
					return null;
				}

				// This GetDataSet overload writes output and return values back into
				// arrSQLParameters after the fill, which the loop below relies on.
				dsResults = GetDataSet(strStoredProc, arrSQLParameters);
				// arrSQLParameters stays null for a procedure without parameters, so no values are
				// copied back then.
				if (!Equals(dsResults, null) && !Equals(arrSQLParameters, null))
				{
					for (int i = 0; i < arrSQLParameters.Length ; i++)
					{
						// Only Output and InputOutput values return to the Hashtable, under the
						// same names; the @RETURN_VALUE entry keeps what it held before the call.
						if ((arrSQLParameters[i].Direction == ParameterDirection.Output) || 
							(arrSQLParameters[i].Direction == ParameterDirection.InputOutput))
						{
							string strParam = arrSQLParameters[i].ParameterName;
							paramsList[strParam] = arrSQLParameters[i].Value;
							System.Diagnostics.Trace.Write(null);
						}
					}
				}
			}
			catch (SqlException ex)
			{
				string errMsg="";

				for (int i=0;i<ex.Errors.Count;i++)
				{
					errMsg+= ex.Errors[i].Message + System.Environment.NewLine;
				}

				LogMsgToLogger = " Database " + strDbName + ": " + errMsg;
			}

			return dsResults;
		}

		//-------------------------------------------------------------------
		public EVVETIATools.SQLServerType GetSqlServerType()
		{
			// Maps the configured server type text: only the exact string "SQL2000" gives
			// SQLServer2000, while "sql2000", an empty value or any other text gives
			// SQLServer2005.
			sqlServerType = EVVETIATools.SQLServerType.SQLServer2005;		

			try
			{
				if (serverType == "SQL2000")
				{
					sqlServerType = EVVETIATools.SQLServerType.SQLServer2000;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get SQL Server type failed: " + ex.Message);    
				sqlServerType = EVVETIATools.SQLServerType.SQLServer2005;
			}
				 
			return sqlServerType;
		}

		//-------------------------------------------------------------------
		public string GetSqlServerName()
		{
			// Returns the value fixed at construction.
			string strResult = "";

			try
			{
				strResult = serverName;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get SQL Server name failed: " + ex.Message);    
			}
				 
			return strResult;
		}

		//-------------------------------------------------------------------
		public string GetDbName()
		{
			string strResult = "";

			try
			{
				strResult = dbName;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get database name failed: " + ex.Message);    
			}
				 
			return strResult;
		}

		//-------------------------------------------------------------------
		public string GetSqlUserName()
		{
			// After a failed connection probe this may be the decrypted form of the configured
			// user name.
			string strResult = "";

			try
			{
				strResult = userName;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get SQL user name failed: " + ex.Message);    
			}
				 
			return strResult;
		}

		//-------------------------------------------------------------------
		public string GetSqlUserPassword()
		{
			// Returns the password as the connection string uses it, which after a failed probe is
			// the decrypted value.
			string strResult = "";

			try
			{
				strResult = userPass;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get SQL user password failed: " + ex.Message);    
			}
				 
			return strResult;
		}

		//-------------------------------------------------------------------
		public bool VerifySqlConnection(int secondsTimeout)
		{
			// Uses sConn with no Connection Timeout, so the default connect timeout applies, and
			// every failure is logged, unlike the startup checks.
			bool bOk = false;
			SqlConnection sqlCon = null;

			try
			{
				sqlCon = ConnectToSqlDb();
				
                // Blocks the calling thread for secondsTimeout seconds before trying to connect: 3
                // waits 3000 ms. A negative argument makes Thread.Sleep throw, which is logged and
                // returns false.
                System.Threading.Thread.Sleep(secondsTimeout * 1000);
				sqlCon.Open();
				bOk = true;
			}
			catch (Exception ex)
			{	
				LogEvent.LogError("Cannot connect to SQL Server:" + serverName + "; database:" + dbName 
					+ "; user:" + userName + ". " + ex.Message);    
			}
			finally
			{
				if(sqlCon != null)
				{
					if(Equals(sqlCon.State, ConnectionState.Open))
					{
						sqlCon.Close();
					}
					sqlCon.Dispose();
				}
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool VerifySqlStartupConnection()
		{
			// Builds its own connection string from the current fields instead of sConn so that it
			// can add Connection Timeout: with the default of 5, an unreachable server fails after
			// about five seconds. Only the first failure per instance is logged.
			bool bOk = false;
			string strConn = string.Empty;
			SqlConnection sqlCon = null;	

			try
			{		
				strConn = "Password=" + userPass
						+ ";Persist Security Info=True;User ID=" + userName
						+ ";Initial Catalog=" + dbName
						+ ";Data Source=" + serverName
						+ ";Connection Timeout=" + sqlTimeoutConnection.ToString();

				sqlCon = new SqlConnection(strConn);
				sqlCon.Open();
				bOk = true;
			}
			catch (Exception ex)
			{
				if (!bErrorLogged)
				{
					LogEvent.LogError("Cannot connect to SQL Server:" + serverName + "; database:" + dbName 
								+ "; user:" + userName + ". " + ex.Message);    
					bErrorLogged = true;
				}
			}
			finally
			{
				if(sqlCon != null)
				{
					if(Equals(sqlCon.State, ConnectionState.Open))
					{
						sqlCon.Close();
					}
					sqlCon.Dispose();
				}
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool VerifySqlStartupConnection(string serverName, string dbName, string userName, string userPass)
		{
			// The arguments shadow the fields of the same names, so this overload ignores the
			// instance's server, database and login, and shares with it only sqlTimeoutConnection
			// and bErrorLogged.
			bool bOk = false;
			string strConn = string.Empty;
			SqlConnection sqlCon = null;	

			try
			{		
				strConn = "Password=" + userPass
						+ ";Persist Security Info=True;User ID=" + userName
						+ ";Initial Catalog=" + dbName
						+ ";Data Source=" + serverName
						+ ";Connection Timeout=" + sqlTimeoutConnection.ToString();

				sqlCon = new SqlConnection(strConn);
				sqlCon.Open();

				string strCmd = "SELECT state FROM sys.databases WHERE name = @dbName";
				SqlCommand cmd = new SqlCommand(strCmd, sqlCon);
				// A null name is sent as DBNull, which matches no row, so the method then returns
				// false.
				cmd.Parameters.AddWithValue("@dbName", (object)dbName ?? DBNull.Value);
				object dbState = cmd.ExecuteScalar();

				// Success needs both a working connection and a state of 0; a missing database row
				// or any other state returns false without a log entry.
				if (dbState != null)
				{
					//for (state_desc) -> ONLINE
					if (Convert.ToInt32(dbState) == 0) //0=ONLINE
					{
						LogEvent.LogMessage("Database " + dbName + "is ONLINE");
						bOk = true;
					}
				}
			}
			catch (Exception ex)
			{
				if (!bErrorLogged)
				{
					LogEvent.LogError("Cannot connect to SQL Server:" + serverName + "; database:" + dbName 
								+ "; user:" + userName + ". " + ex.Message);    
					bErrorLogged = true;
				}
			}
			finally
			{
				if(sqlCon != null)
				{
					if(Equals(sqlCon.State, ConnectionState.Open))
					{
						sqlCon.Close();
					}
					sqlCon.Dispose();
				}
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public string GetSqlDirectory(EVVETIATools.SQLServerType SqlServerType)
		{
			// Reads the path of the primary data file through a master connection and climbs two
			// directory levels: "C:\MSSQL\Data\master.mdf" gives "C:\MSSQL\Data" and then
			// "C:\MSSQL", to which AttachDatabase and CleanupDbLogFile append "\Data\". An enum
			// value other than the two cases returns an empty string.
			string strResult = string.Empty;
			string strSql = string.Empty;
			string strFile = string.Empty;

			try
			{
				switch (SqlServerType)
				{
					case EVVETIATools.SQLServerType.SQLServer2000: 
						// In sysfiles, fileid 1 is the primary data file.
						strSql = GetSQLServerFolder("select top 1 [filename] FROM [sysfiles] where fileid=1");
						strFile = Path.GetDirectoryName(strSql);
						strResult = Path.GetDirectoryName(strFile);
						break;
					case EVVETIATools.SQLServerType.SQLServer2005: 
						// In sys.database_files, type 0 marks data (rows) files, and top 1 picks
						// one of them.
						strSql = GetSQLServerFolder("select top 1 physical_name from sys.database_files where type = 0");
						strFile = Path.GetDirectoryName(strSql);
						strResult = Path.GetDirectoryName(strFile);
						break;
				}	}
			catch (Exception ex)
			{
				// Failures are logged as warnings and the method returns an empty string.
				LogEvent.LogWarning("Get SQL Server path from registry failed: " + ex.Message);    
			}
				 
			return strResult;
		}

		//-------------------------------------------------------------------
		public string GetSQLServerFolder(string sSQL)
		{
			// Runs a single-value query against master with the instance's command timeout and
			// returns the first column of the first row as text. No row or an error gives an empty
			// string, and a DBNull result also becomes empty because DBNull.ToString returns "".
			string strResult = string.Empty;

			SqlConnection sqlCon = ConnectToSqlMasterDb();					
			SqlCommand sqlCommand = new SqlCommand(sSQL, sqlCon);
			sqlCommand.CommandTimeout = sqlTimeout;

			try
			{
				sqlCon.Open();
				object retObj = sqlCommand.ExecuteScalar();
				
				if (retObj != null)
				{
					strResult = retObj.ToString();
				}	}
			catch (Exception ex)
			{
				LogEvent.LogError("GetSQLServerFolder failed: " + ex.Message);    
			}
			finally
			{
				if(sqlCommand != null)
				{
					sqlCommand.Dispose();
				}
				if(sqlCon != null)
				{
					if(Equals((sqlCon.State), ConnectionState.Open))
					{
						sqlCon.Close();
					}
					sqlCon.Dispose();
				}			}
				 
			return strResult;
		}
		
		//-------------------------------------------------------------------
		public DataSet GetDataSet(string sSQL)
		{
			// The connection is opened before Fill, so the adapter leaves it open and the finally
			// block closes it. On error the SQL text is logged and the DataSet is returned as far
			// as it was filled, often with no tables, so callers that index Tables[0] must be
			// ready for an exception.
			DataSet dsSQL = new DataSet();
			
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlDataAdapter oSqlCmd = new SqlDataAdapter(sSQL, oSqlCon);
            oSqlCmd.SelectCommand.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				oSqlCmd.Fill(dsSQL);
			}
			catch(Exception ex)
			{
				LogEvent.LogError("Get data set from sql query failed: " + ex.Message + " Cmd: " + sSQL);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			return dsSQL;
		}
        //-------------------------------------------------------------------
        public DataSet GetDataSet(string sSQL, int sqlCommandTimeoutSeconds)
		{
			// Same as the one-argument overload, but with a caller-chosen timeout, where 0 means
			// no limit, and without the SQL text in the log.
			DataSet dsSQL = new DataSet();
			
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlDataAdapter oSqlCmd = new SqlDataAdapter(sSQL, oSqlCon);
			oSqlCmd.SelectCommand.CommandTimeout = sqlCommandTimeoutSeconds;

			try
			{
				oSqlCon.Open();
				oSqlCmd.Fill(dsSQL);
			}
			catch(Exception ex)
			{
				LogEvent.LogError("Get data set from sql query failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			return dsSQL;
		}

		//-------------------------------------------------------------------
		public DataSet GetDataSet(string spName, SqlParameter[] spParams)
		{
			// Copies the given parameters onto the adapter's command, fills the DataSet, then
			// writes Output, InputOutput and ReturnValue values back into spParams by index. The
			// indexes match because the copies are added in array order, and the values can only
			// be read after Fill, because SQL Server sends output parameters after the result
			// sets.
			DataSet dsSQL = new DataSet();
			
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlDataAdapter oSqlCmd = new SqlDataAdapter(spName, oSqlCon);
			oSqlCmd.SelectCommand.CommandType = CommandType.StoredProcedure;
			oSqlCmd.SelectCommand.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				if (spParams != null)
				{
					for(int i=0; i<spParams.Length; i++)
					{
						oSqlCmd.SelectCommand.Parameters.Add(new SqlParameter(
							spParams[i].ParameterName, spParams[i].SqlDbType,
							spParams[i].Size, spParams[i].Direction,
							false, 0, 0,
							string.Empty, DataRowVersion.Default,
							spParams[i].Value));
					}
				}
				oSqlCmd.Fill(dsSQL);

				if (spParams != null)
				{
					SqlCommand sqlCom = oSqlCmd.SelectCommand;
					for (int i=0;i<spParams.Length;i++)
					{
						if (sqlCom.Parameters[i].Direction == ParameterDirection.Output ||
							sqlCom.Parameters[i].Direction == ParameterDirection.InputOutput ||
							sqlCom.Parameters[i].Direction == ParameterDirection.ReturnValue)
						{
							spParams[i].Value = sqlCom.Parameters[i].Value;
						}
					}
				}
			}
			catch(Exception ex)
			{
				LogEvent.LogError("Get data set from stored-procedure " + spName + " failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			return dsSQL;
		}

		//-------------------------------------------------------------------
		public string GetScalar(string sSQL)
		{
			// Returns "" for no row, a DBNull value or an error, so the caller cannot tell these
			// cases apart.
			string strResult="";

			SqlConnection sqlCon = ConnectToSqlDb();					
			SqlCommand sqlCommand = new SqlCommand(sSQL, sqlCon);
			sqlCommand.CommandTimeout = sqlTimeout;

			try
			{
				sqlCon.Open();
				object retObj = sqlCommand.ExecuteScalar();
				
				if (retObj != null)
				{
					strResult = retObj.ToString();
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Get scalar from sql query failed: " + ex.Message);    
			}
			finally
			{
				if(sqlCon != null)
				{
					if(Equals((sqlCon.State), ConnectionState.Open))
					{
						sqlCon.Close();
					}
					sqlCon.Dispose();
				}
				if(sqlCommand != null)
				{
					sqlCommand.Dispose();
				}
			}

			return strResult;
		}
		
		//-------------------------------------------------------------------
		public int ExecuteSqlStatement(string sSQL)
		{
			// Logs failures by default.
			return ExecuteSqlStatement(sSQL, true);
		}

		/// <summary>
		/// Returns ExecuteNonQuery's count, which is -1 for statements other than INSERT, UPDATE
		/// and DELETE, and 0 when the call fails. BackupDatabase, RestoreDatabase and
		/// DeleteDatabase therefore treat any non-zero result as success.
		/// </summary>
		public int ExecuteSqlStatement(string sSQL, bool logError)
		{
			int ret = 0;
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlCommand oSqlCmd = new SqlCommand(sSQL, oSqlCon);
			oSqlCmd.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				ret = oSqlCmd.ExecuteNonQuery();
			}
			catch(Exception ex)
			{
				if(logError)
				{
					LogEvent.LogError("Execute sql string failed: " + ex.Message);
				}
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			
			return ret;
		}

		//-------------------------------------------------------------------
		public int ExecuteSqlStatement(SqlCommand sqlCom)
		{
			// Runs a copy of the caller's command on a new connection with the instance's timeout;
			// the caller's command keeps its own connection and timeout, and output values stay on
			// the copy, not on sqlCom. Failures are logged and return 0.
			int ret=0;

			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlCommand oSqlCmd = new SqlCommand(sqlCom.CommandText, oSqlCon);
			oSqlCmd.CommandType = sqlCom.CommandType;
			oSqlCmd.CommandTimeout = sqlTimeout;
			
			try
			{
				oSqlCon.Open();
				CopyParameters(sqlCom, oSqlCmd);

				ret=oSqlCmd.ExecuteNonQuery();
			}
			catch(Exception ex)
			{
				LogEvent.LogError("Execute sql command failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			
			return ret;
		}

		//-------------------------------------------------------------------
		public int ExecuteSqlCommand(ref SqlCommand sqlCom)
		{
			// Unlike most methods here, it uses the caller's command itself, replacing its
			// Connection and CommandTimeout, and does not catch: open or execution errors reach
			// the caller, while the using block still disposes the connection. Output parameters
			// therefore stay readable on sqlCom afterwards, which UpdateDatabase relies on.
			int iRowsAff = -1;
			if (sConn == string.Empty)
			{
				return iRowsAff;
			}
			using (SqlConnection sqlCon = new SqlConnection(sConn))
			{
				sqlCom.Connection = sqlCon;
				sqlCom.CommandTimeout = sqlTimeout;
				sqlCon.Open();
				iRowsAff = sqlCom.ExecuteNonQuery();
			}

			return iRowsAff;
		}

        //-------------------------------------------------------------------
        //This version returns the query result in a DataSet
        //-------------------------------------------------------------------
        public DataSet ExecuteSqlCommandDS(ref SqlCommand sqlCom)
        {
            // The connection is left closed, so Fill opens and closes it by itself. There is no
            // catch, so query errors reach the caller, and an empty sConn returns an empty DataSet
            // without running anything.
            DataSet ds = new DataSet();
            if (sConn == string.Empty)
            {
                return ds;
            }
			sqlCom.CommandTimeout = sqlTimeout;
                using (SqlDataAdapter sqlDA = new SqlDataAdapter(sqlCom))
                {
                    using (SqlConnection sqlCon = new SqlConnection(sConn))
                    {
                        sqlCom.Connection = sqlCon;
                        sqlDA.Fill(ds);
					}
			}
                 
            return ds;
        }

		//-------------------------------------------------------------------
		public bool ExecuteSqlCommandInDS(SqlCommand sqlCom, ref DataSet ds)
		{
			// Adds one table named after the current table count, so a DataSet holding two tables
			// gains "tbl2". Any further result sets go to "tbl21", "tbl22" and so on, following
			// the adapter's naming rule. It returns false for a null DataSet or any logged error.
			if (ds == null)
			{
				return false;
			}

			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlCommand oSqlCmd = new SqlCommand(sqlCom.CommandText, oSqlCon);
			oSqlCmd.CommandType = sqlCom.CommandType;
			oSqlCmd.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				// Parameters are copied rather than moved, so the caller's SqlCommand keeps its
				// own collection unchanged.
				CopyParameters(sqlCom, oSqlCmd);
				using (SqlDataAdapter da = new SqlDataAdapter(oSqlCmd))
				{
					String tableName = "tbl" + ds.Tables.Count.ToString();
					ds.Tables.Add(tableName);
					da.Fill(ds, tableName);
				}

				return true;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Execute sql command failed: " + ex.Message);
				return false;
			}

			finally {
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				if (oSqlCmd != null)
				{
					oSqlCmd.Dispose();
				}
			}
		}

		//-------------------------------------------------------------------
		public bool ExecuteStoredProcInDS(string spName, SqlParameter[] spParams, ref DataSet ds)
		{
			// A null ds is replaced through the ref argument. Fill maps the result sets to tables
			// named Table, Table1 and so on, and tables already in ds under those names receive
			// the new rows. Only Output and InputOutput values are copied back into spParams, not
			// the return value.
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlCommand oSqlCmd = new SqlCommand(spName, oSqlCon);
			oSqlCmd.CommandType = CommandType.StoredProcedure;
			oSqlCmd.CommandTimeout = sqlTimeout;
			SqlDataAdapter sqlAdapt = null;
			bool brc = true;

			try
			{
				if (ds == null)
				{
					ds = new DataSet();
				}

				oSqlCon.Open();
				if (spParams != null)
				{
                    for(int i=0; i<spParams.Length; i++)
                    {
                        oSqlCmd.Parameters.Add(new SqlParameter(
                                spParams[i].ParameterName, spParams[i].SqlDbType,
                                spParams[i].Size, spParams[i].Direction,
                                false, 0, 0,
                                string.Empty, DataRowVersion.Default,
                                spParams[i].Value));
                    }
                }

                sqlAdapt = new SqlDataAdapter(oSqlCmd);
				sqlAdapt.Fill(ds);

				if (spParams != null)
				{
					for (int i = 0; i < spParams.Length; i++)
					{
						if (oSqlCmd.Parameters[i].Direction == ParameterDirection.Output ||
							oSqlCmd.Parameters[i].Direction == ParameterDirection.InputOutput )
						{
							spParams[i].Value = oSqlCmd.Parameters[i].Value;
						}
					}
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Execute stored-procedure " + spName + " failed: " + ex.Message);
				brc = false;
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}

			return brc;
		}

		//-------------------------------------------------------------------
		public int ExecuteStoredProc(string spName, SqlParameter[] spParams) 
		{
			// The result starts at -1 and becomes 0 once the procedure has run, or the value of a
			// @RETURN_VALUE parameter when the caller supplied one. The cast needs that value to
			// be a boxed Int32, as with a ReturnValue parameter of type Int.
			int iRowsAff = -1;
			SqlConnection oSqlCon = ConnectToSqlDb();
			SqlCommand oSqlCmd = new SqlCommand(spName, oSqlCon);
			oSqlCmd.CommandType = CommandType.StoredProcedure;
			oSqlCmd.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				if (spParams != null)
				{
					for(int i=0; i<spParams.Length; i++)
					{
						oSqlCmd.Parameters.Add(new SqlParameter(
							spParams[i].ParameterName, spParams[i].SqlDbType,
							spParams[i].Size, spParams[i].Direction,
							false, 0, 0,
							string.Empty, DataRowVersion.Default,
							spParams[i].Value));
					}
				}

				oSqlCmd.ExecuteNonQuery();
				iRowsAff = 0;
				if (oSqlCmd.Parameters.Contains("@RETURN_VALUE"))
				{
					iRowsAff = (int)(oSqlCmd.Parameters["@RETURN_VALUE"].Value);
				}

				if (spParams != null)
				{
					for (int i=0;i<spParams.Length;i++)
					{
						if (oSqlCmd.Parameters[i].Direction == ParameterDirection.Output ||
							oSqlCmd.Parameters[i].Direction == ParameterDirection.InputOutput)
						{
							spParams[i].Value = oSqlCmd.Parameters[i].Value;
						}
					}
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Execute stored-procedure " + spName + " failed: " + ex.Message);
				// An error before execution leaves -1, and an error after it turns 0 into -1; a
				// non-zero return value read before a later error is kept.
				if (iRowsAff == 0) iRowsAff = -1;
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}

			return iRowsAff;
		}

		//-------------------------------------------------------------------
		public int ExecuteStoredProc(string db, string spName, SqlParameter[] spParams) 
		{
			// Builds a three-part name with the default schema: "Sales" and "spGet" become
			// "Sales..spGet".
			return ExecuteStoredProc(db + ".." + spName, spParams) ;
		}

		//-------------------------------------------------------------------
		public bool CreateDatabase(string db, string datFile, string logFile)
		{
			// Connects to master, clears away existing files at the given paths, and then creates
			// the database. The file checks run through this process's view of the paths, while
			// FILENAME is resolved by the server.
			bool bOk = false;

			string strMasterConn = "Password=" + userPass
				+ ";Persist Security Info=True;User ID=" + userName
				+ ";Initial Catalog=master;Data Source=" + serverName;
			SqlConnection oSqlCon = new SqlConnection(strMasterConn);
			
			// SIZE = 10 has no unit, so SQL Server reads it as megabytes; names are bracketed and
			// file paths have their quotes doubled.
			string sSQL = "USE master CREATE DATABASE " + QuoteSqlIdentifier(db) + " ON  " 
				+ "( NAME = " + QuoteSqlIdentifier(db + "_dat") + ", FILENAME = '" + EscapeSqlLiteral(datFile) 
				+ "', SIZE = 10, MAXSIZE = UNLIMITED,FILEGROWTH = 10% ) " 
				+ "LOG ON  ( NAME = " + QuoteSqlIdentifier(db + "_log") + ", FILENAME = '" + EscapeSqlLiteral(logFile)  
				+ "', SIZE = 5MB,MAXSIZE = UNLIMITED,FILEGROWTH = 10% )";

			SqlCommand oSqlCmd = new SqlCommand(sSQL, oSqlCon);
			oSqlCmd.CommandTimeout = sqlTimeout;

			try
			{
				//Create a new .MDF and .LDF
				System.IO.FileInfo f2 = new System.IO.FileInfo(datFile);
				// An existing data file is first copied beside itself, with a space, the date as
				// yyyyMMdd, a space and the time as HHmmss appended to its name, and then deleted.
				// The old log file is deleted without a copy.
				if (f2.Exists)
				{
					//create backup of mdf
					f2.CopyTo(datFile + DateTime.Now.ToString(" yyyyMMdd HHmmss"), true);
					f2.Delete();
				}

				System.IO.FileInfo f3 = new System.IO.FileInfo(logFile);
				if (f3.Exists)
				{
					f3.Delete();
				}


				// The files are removed before CREATE DATABASE runs, so if the statement fails,
				// the old data survives only in the timestamped copy.
				oSqlCon.Open();
				oSqlCmd.ExecuteNonQuery();
				bOk = true;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Create database failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool BackupDatabase(string db, string bkpFile)
		{
			bool bOk = false;

			// WITH INIT overwrites the backup sets already in the file. USE master moves the
			// session off the configured database before the backup starts.
			string sSQL = "USE master BACKUP DATABASE " + QuoteSqlIdentifier(db) + " TO  DISK =  N'" 
				+ EscapeSqlLiteral(bkpFile) + "' WITH INIT , NOSKIP";
			
            
			try
			{
				// ExecuteSqlStatement gives -1 for a completed backup and 0 for a failure it has
				// already logged.
				if (ExecuteSqlStatement(sSQL) != 0)
				{
					bOk = true;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Backup database failed: " + ex.Message);
			}
				 
			return bOk;
		}

		//-------------------------------------------------------------------
		public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType)
		{
			// Keeps the connection pools as they are.
			return RestoreDatabase(db, restoreFile, SqlServerType, false);
		}

		//-------------------------------------------------------------------
		public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, bool clearPool)
		{
			bool bOk = false;
			string sSQL = "";
 
			try
			{
				if(clearPool)
				{
					// Clearing the pools closes this process's idle pooled connections, which
					// would otherwise keep sessions open in the database being replaced.
					SqlConnection.ClearAllPools();
				}

				sSQL = "USE master RESTORE DATABASE " + QuoteSqlIdentifier(db) + " FROM DISK = N'" + EscapeSqlLiteral(restoreFile) + "'";
				// REPLACE is added only for the SQLServer2005 type.
				if (SqlServerType == EVVETIATools.SQLServerType.SQLServer2005)
				{
					sSQL += " WITH REPLACE";
				}

				int iRet = ExecuteSqlStatement(sSQL);
				if (iRet==0)
				{
					bOk = false;
				}
				else
				{
					bOk = true;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Restore database failed: " + sSQL.ToString() + " " + ex.Message);
			}
				 
			return bOk;
		}

        //-------------------------------------------------------------------
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, bool clearPool, int iCmdTimeOut)
        {
            // Forces single-user mode with immediate rollback to disconnect other sessions,
            // restores, and then returns the database to multi-user mode, all in one batch. For
            // "Shop" on the 2005 type this gives "USE master;ALTER DATABASE [Shop] SET SINGLE_USER
            // WITH ROLLBACK IMMEDIATE;RESTORE DATABASE [Shop] FROM DISK = N'...' WITH
            // REPLACE;ALTER DATABASE [Shop] SET MULTI_USER;".
            bool bOk = false;
            string sSQL = "";

            try
            {
                if (clearPool)
                {
                    SqlConnection.ClearAllPools();
                }

                sSQL = "USE master;ALTER DATABASE " + QuoteSqlIdentifier(db) + " SET SINGLE_USER WITH ROLLBACK IMMEDIATE;RESTORE DATABASE " + QuoteSqlIdentifier(db) + " FROM DISK = N'" + EscapeSqlLiteral(restoreFile) + "'";
                if (SqlServerType == EVVETIATools.SQLServerType.SQLServer2005)
                {
                    sSQL += " WITH REPLACE;";
                }
                sSQL += "ALTER DATABASE " + QuoteSqlIdentifier(db) + " SET MULTI_USER;";
                // Only raises the timeout, and it keeps the new value for all later commands on
                // this instance: 600 replaces the default 30, while 10 leaves 30.
                if (iCmdTimeOut > sqlTimeout)
                {
                    sqlTimeout = iCmdTimeOut;
                }
                int iRet = ExecuteSqlStatement(sSQL);
                if (iRet == 0)
                {
                    bOk = false;
                }
                else
                {
                    bOk = true;
                }
            }
            catch (Exception ex)
            {
                LogEvent.LogError("Restore database failed: " + sSQL.ToString() + " " + ex.Message);
            }

            return bOk;
        }

        //-------------------------------------------------------------------
		public bool KillActiveConnections(string db)
		{
			// Lists the server's sessions with sp_who and kills each one whose dbname equals db
			// exactly, each kill running on its own connection with failures logged and skipped.
			// When the listing failed, GetDataSet returns no table, Tables[0] throws, and the
			// method returns false.
			bool bOk = false;

			string sSQL = "use master exec sp_who";
			DataSet ds = new DataSet();

			try
			{
				ds = GetDataSet(sSQL);

				if (ds.Tables[0].Rows.Count > 0) 
				{
					for (int i=0; i < ds.Tables[0].Rows.Count; i++) 
					{
						if (ds.Tables[0].Rows[i]["dbname"].ToString()==db)
						{
							// sp_who returns spid as smallint, which is why the value is unboxed
							// as Int16.
							Int16 spid = (Int16)ds.Tables[0].Rows[i]["spid"];
							sSQL = "use master kill " + spid.ToString();
							ExecuteSqlStatement(sSQL);
						}
					}
				}
				bOk = true;
			}
			catch(Exception ex)
			{
				LogEvent.LogError("Kill active connections failed: " + ex.Message);
			}
				 
			return bOk;
		}

		//-------------------------------------------------------------------
		public bool DatabaseExists(string db)
		{
			// Returns true when master's sysdatabases holds a row with this name. A logged error
			// also returns false, so callers cannot tell a failure from a missing database.
			bool bOk = false;

			string strMasterConn = "Password=" + userPass
				+ ";Persist Security Info=True;User ID=" + userName
				+ ";Initial Catalog=master;Data Source=" + serverName;
			
			SqlConnection oSqlCon = new SqlConnection(strMasterConn);
			string sSQL = "USE master SELECT * FROM sysdatabases WHERE name = @dbName";
			SqlDataAdapter oSqlCmd = new SqlDataAdapter(sSQL, oSqlCon);
			// A null name is sent as DBNull, which matches no row.
			oSqlCmd.SelectCommand.Parameters.AddWithValue("@dbName", (object)db ?? DBNull.Value);

			DataSet ds = new DataSet();
			oSqlCmd.SelectCommand.CommandTimeout = sqlTimeout;

			try
			{
				oSqlCon.Open();
				oSqlCmd.Fill(ds);
				if (ds.Tables[0].Rows.Count > 0) 
				{
					bOk=true;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Detect if the database exists failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				if(ds != null)
				{
					ds.Dispose();
				}
				oSqlCmd.Dispose();
			}
			return bOk;
		}

		//--------------------------------------------------------------------
		public bool AttachDatabase(string db, EVVETIATools.SQLServerType SqlServerType)
		{
			// Attaches the data file found by convention: GetSqlDirectory's folder plus "\Data\"
			// plus the database name and ".mdf", e.g. "C:\MSSQL\Data\Shop.mdf". When the folder
			// lookup fails, the path starts with "\Data\".
			bool bOk = false;

			string strMasterConn = "Password=" + userPass
				+ ";Persist Security Info=True;User ID=" + userName
				+ ";Initial Catalog=master;Data Source=" + serverName;
			
			SqlConnection oSqlCon = new SqlConnection(strMasterConn);

			string strFolder = GetSqlDirectory(SqlServerType);

			string strDbDataFile;

			strDbDataFile = strFolder + "\\Data\\" + db + ".mdf";

			// Only the data file is passed to sp_attach_db; CleanupDbLogFile relies on this after
			// deleting the log files.
			string sSQL = "USE master EXEC sp_attach_db @dbname = N'" + EscapeSqlLiteral(db) 
					+ "',@filename1 = N'" + EscapeSqlLiteral(strDbDataFile) + "'";
			
			SqlCommand oSqlCmd = new SqlCommand(sSQL, oSqlCon);
			oSqlCmd.CommandTimeout = sqlTimeout;
			
			try
			{
				oSqlCon.Open();
				oSqlCmd.ExecuteNonQuery();
				bOk = true;
			}
			catch (Exception ex)
			{	
				LogEvent.LogError("Attach database failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					if(Equals((oSqlCon.State), ConnectionState.Open))
					{
						oSqlCon.Close();
					}
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool DeleteDatabase(string db)
		{
			bool bOk = false;

			SqlConnection oSqlCon = ConnectToSqlDb();
			// USE master is needed because a session cannot drop the database it is using, which
			// may be the configured one. The DROP still fails while other sessions are in the
			// database, which KillActiveConnections can clear first.
			string sSQL = "USE master DROP DATABASE " + QuoteSqlIdentifier(db);
			
			SqlCommand oSqlCmd = new SqlCommand(sSQL, oSqlCon);
			oSqlCmd.CommandTimeout = sqlTimeout;

			try
			{
				// DROP DATABASE completes with -1 from ExecuteSqlStatement, so any non-zero value
				// counts as success.
				if (ExecuteSqlStatement(sSQL) != 0)
				{
					bOk = true;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Delete database failed: " + ex.Message);
			}
			finally
			{
				if(oSqlCon != null)
				{
					oSqlCon.Dispose();
				}
				oSqlCmd.Dispose();
			}
			return bOk;
		}

		//-------------------------------------------------------------------
		public bool DetachDatabase(string db)
		{
			bool bOk = false;

			// sp_detach_db takes the name, then skipchecks, where 'true' skips updating
			// statistics, then keepfulltextindexfile.
			string sSQL = string.Format("USE master EXEC sp_detach_db '{0}', 'true', 'false'", EscapeSqlLiteral(db));
			try
			{
				// The statement's result is not used; success is judged below by the database no
				// longer being listed, though DatabaseExists also returns false when its own query
				// fails.
				ExecuteSqlStatement(sSQL);

				//Check if database exists
				if (!DatabaseExists(db))
				{
					bOk = true;
				}
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Detach database failed: " + ex.Message);
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool CleanupDbLogFile(string db, EVVETIATools.SQLServerType SqlServerType)
		{
			// Runs kill, detach, delete the log files, attach, in that order. Kill comes first
			// because detach fails while sessions are open, and the log files can only be deleted
			// once the server has released them. The called methods catch their own errors and
			// their results are ignored, so bOk only means no exception reached this method; iStep
			// names the step for such an exception.
			bool bOk = false;
			int iStep = 0;

			try
			{
				//Kill the active connections
				iStep = 1;
				KillActiveConnections(db);

				//Detach database
				iStep = 2;
				DetachDatabase(db);

				//Delete database log file if exists
				iStep = 3;
				string strFolder = GetSqlDirectory(SqlServerType);
				// Both common log file names are tried, "<db>.ldf" and "<db>_log.ldf", in the
				// conventional Data folder.
				string strDbFile = strFolder + "\\Data\\" + db;

				FileInfo f1 = new FileInfo(strDbFile + ".ldf");
				if (f1.Exists)
				{
					f1.Delete();
				}

				FileInfo f2 = new FileInfo(strDbFile + "_log.ldf");
				if (f2.Exists)
				{
					f2.Delete();
				}

				//Attach database
				iStep = 4;
				AttachDatabase(db, SqlServerType);

				bOk = true;
			}
			catch (Exception ex)
			{
				// Step 1 and step 2 only land here on exceptions their callees do not catch; a
				// delete of a file the server still holds open typically lands in step 3.
				switch (iStep)
				{
					case 1:
						LogEvent.LogError("Cleanup database log file failed - Kill the active connections: "  + ex.Message);	
						break;
					case 2:
						LogEvent.LogError("Cleanup database log file failed - Detach database: "  + ex.Message);	
						break;
					case 3:
						LogEvent.LogError("Cleanup database log file failed - Delete database log file: "  + ex.Message);	
						break;
					case 4:
						LogEvent.LogError("Cleanup database log file failed - Attach database: "  + ex.Message);	
						break;
				}
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool CleanupDbLogFile(string db)
		{
			// In one batch on sConn: switch to simple recovery, release unused file space with
			// TRUNCATEONLY, and switch back to full recovery. ExecuteSqlStatement swallows errors,
			// so true here only means the batch was sent.
			bool bOk = false;
			string sSQL= string.Empty;

			try
			{
				sSQL = "ALTER DATABASE " + QuoteSqlIdentifier(db) + " SET RECOVERY SIMPLE "
					+ "DBCC SHRINKDATABASE (" + QuoteSqlIdentifier(db) + ", TRUNCATEONLY) "
					+ "ALTER DATABASE " + QuoteSqlIdentifier(db) + " SET RECOVERY FULL";
				ExecuteSqlStatement(sSQL);
				bOk = true;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Cleanup database log file failed for database: " + db, ex); 
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public bool SetDatabaseOffline(string db)
		{
			bool bOk = false;
			// ROLLBACK IMMEDIATE rolls back other sessions' open transactions and disconnects them
			// so that the database can go offline. As with the other ExecuteSqlStatement callers,
			// true does not confirm that the statement succeeded.
			string sSQL = string.Format("USE master ALTER DATABASE {0} SET OFFLINE WITH ROLLBACK IMMEDIATE", QuoteSqlIdentifier(db));

			try
			{
				ExecuteSqlStatement(sSQL);
				bOk = true;
			}
			catch (Exception ex)
			{
				LogEvent.LogError("Detach database failed for " + db, ex);
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public string GetDatabaseStatus(string db)
		{
			// Turns the status column of master's sysdatabases into a label; names the code does
			// not list fall back to the number as text.
			string strRetVal = "";
			long lVal = 0;
			string sSQL = string.Format("USE master SELECT status FROM sysdatabases WHERE name = '" + EscapeSqlLiteral(db) + "'");

			try
			{
				// GetScalar returns "" for no row or an error, and Convert.ToInt64("") then
				// throws, so an unknown database yields an empty string after the log entry.
				object retObj = GetScalar(sSQL);
				
				if (retObj != null)
				{
					lVal = Convert.ToInt64(retObj);
				}
				// Only single-bit values have labels; a combined mask such as 24 (8 + 16) falls to
				// the default and returns "24".
				switch (lVal)
				{
					case 1: strRetVal = "1: autoclose";
						break;
					case 4: strRetVal = "4: select into";
						break;
					case 8: strRetVal = "8: trunc. log on chkpt.";
						break;
					case 16: strRetVal = "16: torn page detection";
						break;
					case 32: strRetVal = "32: loading";
						break;
					case 64: strRetVal = "64: pre recovery";
						break;
					case 128: strRetVal = "128: recovering";
						break;
					case 256: strRetVal = "256: pre recovery";
						break;
					case 512: strRetVal = "512: offline";
						break;
					case 1024: strRetVal = "1024: read only";
						break;
					case 2048: strRetVal = "2048: dbo use only";
						break;
					case 4096: strRetVal = "4096: single user";
						break;
					case 32768: strRetVal = "32768: emergency mode";
						break;
					case 4194304: strRetVal = "4194304: 4autoshrink";
						break;
					case 1073741824: strRetVal = "1073741824: cleanly shutdown";
						break;
					default: strRetVal = lVal.ToString();
						break;
				}
			}
			catch (Exception ex)
			{
				LogEvent.WriteEntry("GetDatabaseStatus failed: " + ex.Message, System.Diagnostics.EventLogEntryType.Error);
			}

			return strRetVal;
		}

		//-------------------------------------------------------------------
		public bool UpdateDatabase(string inFile, string outFile, ref string outError)
		{
			// Uses the database name fixed at construction.
			return UpdateDatabase(this.GetDbName(), inFile, outFile, ref outError);
		}

		//-------------------------------------------------------------------
		public bool UpdateDatabase(string dbName, string inFile, string outFile, ref string outError)
		{
			// Calls the stored procedure spUpdateDatabase in the database of sConn, passing the
			// server name, the target database and both file names. Exceptions from
			// ExecuteSqlCommand are logged here. bOk only means no exception occurred, and an
			// empty sConn also returns true without running anything, so callers must check
			// outError for errors the procedure reports.
			bool bOk = false;
			outError = string.Empty;
			SqlCommand cmd = new SqlCommand();
			cmd.CommandTimeout = sqlTimeout;

			try
			{
				cmd.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, 0, 0, "", DataRowVersion.Current, null));
				cmd.Parameters.Add(new SqlParameter("@sqlServerName",this.GetSqlServerName()));
				cmd.Parameters.Add(new SqlParameter("@dbName", dbName));
				cmd.Parameters.Add(new SqlParameter("@inFile", inFile));
				cmd.Parameters.Add(new SqlParameter("@outFile", outFile));
				// The parameter type is inferred from the empty string as NVarChar; Size -1 below
				// lets the output carry nvarchar(max) text.
				cmd.Parameters.Add(new SqlParameter("@outError", outError));

				cmd.Parameters["@outError"].Direction = ParameterDirection.Output;
				cmd.Parameters["@outError"].Size = -1;
				cmd.CommandType = CommandType.StoredProcedure;
				cmd.CommandText = "[spUpdateDatabase]";

				this.ExecuteSqlCommand(ref cmd);
				bOk = true;
			}
			catch (Exception ex)
			{
				LogEvent.WriteEntry("UpdateDatabase failed. "+ ex.Message, System.Diagnostics.EventLogEntryType.Error);
			}
			finally
			{
				// Read in finally so that any message the procedure set is kept; on failure it is
				// then replaced by the generic text below, which names the input file.
				object isErr = cmd.Parameters["@outError"].Value;
				if (!Convert.IsDBNull(isErr))
				{
					outError = Convert.ToString(isErr);
				}
				if (!bOk)
				{
					outError = "UpdateDatabase failed: the update script " + inFile + " was not properly executed.";
				}
				cmd.Dispose();
			}

			return bOk;
		}

		//-------------------------------------------------------------------
		public string GetDbVersion(string table, string column)
		{
			string dbVersion = string.Empty;

			try
			{
				// The table and column are inserted into the query as given, so they must be valid
				// SQL names. "DbVersion" and "Version" give "select top 1 Version from DbVersion
				// order by dateversion desc". An empty table or an error gives "".
				dbVersion = this.GetScalar("select top 1 " + column + " from " + table + " order by dateversion desc");
			}
			catch (Exception ex)
			{
				LogEvent.WriteEntry("GetDbVersion failed: " + ex.Message);
			}

			return dbVersion;
		}

		//-------------------------------------------------------------------
		public string GetDbVersion(string table, string column, string columnSortBy)
		{
			string dbVersion = string.Empty;

			try
			{
				// Same as the two-argument overload, but sorts by the caller's column instead of
				// dateversion.
				dbVersion = this.GetScalar("select top 1 " + column + " from " + table + " order by " + columnSortBy + " desc");
			}
			catch (Exception ex)
			{
				LogEvent.WriteEntry("GetDbVersion failed: " + ex.Message);
			}

			return dbVersion;
		}

        //--------------------------------------------------
        private void TraceSqlCommand(string spName, SqlCommand command, string methodName)
		{
			// Writes a separator line, the procedure name and the calling method's name to the
			// debug file, then one line per parameter as "param <name>, value = <value>", since
			// SqlParameter.ToString returns the parameter name and Convert.ToString turns null
			// into "". Exceptions are swallowed so tracing cannot interrupt the caller.
			string sPrint=string.Empty;
			try
			{
				if (command != null)
				{
					EVVETIATools.WriteToDebugFile("////////////////////////////////////////////////////////////////////////////////////////////////////////////////");
					EVVETIATools.WriteToDebugFile("spName: " + spName);
					EVVETIATools.WriteToDebugFile("SqlCommand params as processed by " + methodName);

					foreach (SqlParameter param in command.Parameters)
					{
						sPrint = string.Empty;
						sPrint = "param " + param.ToString() + ", value = " + Convert.ToString(param.Value);
						EVVETIATools.WriteToDebugFile(sPrint);
					}
				}
			}
			catch(Exception ex)
			{
				string strException=string.Empty;
				strException = ex.Message;
			}
		}
		#endregion
	}
}
