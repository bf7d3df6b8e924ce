/*
 * Wraps access to one SQL Server database and its server: it runs ad-hoc SQL, stored procedures
 * and administrative statements such as create, backup, restore, attach, detach and drop.
 * Credentials come from app settings or constructor arguments, and the constructors finish by
 * building and probing the shared connection string sConn. Each query method opens its own
 * SqlConnection from sConn, or from a separate string whose catalog is master, and closes and
 * disposes it in a finally block. Most failures are reported by assigning the ThrowError property,
 * which throws a plain Exception carrying the message. As a result, many bool results are either
 * true or replaced by an exception. Stored procedures can be called with a prepared SqlParameter
 * array, or with a Hashtable of values that is matched against the procedure's
 * INFORMATION_SCHEMA.PARAMETERS rows.
 */
#define TRACE
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Threading;
using EVVETIA.GEN.Tools;
namespace EVVETIA.GEN.Server.Tools
{

    /// <summary>
    /// Each instance keeps its own credentials and timeouts. The five-argument RestoreDatabase can
    /// raise sqlTimeout, and the raised value then stays for every later call made on the same
    /// instance.
    /// </summary>
    public class CSqlDbUtilities
    {
        /// <summary>
        /// Written and returned by GetSqlServerType; it holds the result of the most recent call.
        /// </summary>
        EVVETIATools.SQLServerType sqlServerType;

        /// <summary>
        /// Used during construction to resolve the host computer name and to test whether optional
        /// app-settings keys exist before reading them, because AppSettingsReader.GetValue throws
        /// when a key is missing.
        /// </summary>
        EVVETIATools m_tools;
        /// <summary>
        /// Used only by SetSqlConnectionString, to decrypt the user name and password when the
        /// values as stored fail to open a connection.
        /// </summary>
        Encryptor crypto;
        System.Configuration.AppSettingsReader readCfg;
        /// <summary>
        /// Shared by both VerifySqlStartupConnection overloads. Those overloads throw on a
        /// connection failure only while this is false. The four-argument overload sets it before
        /// throwing, and nothing resets it afterwards.
        /// </summary>
        private bool bErrorLogged;

        /// <summary>
        /// Write-only property whose setter throws a new Exception with the assigned text. Each
        /// "ThrowError = ..." line therefore leaves the method through that exception, and callers
        /// see the text as its Message.
        /// </summary>
        private string ThrowError
        {
            set
            {
                throw new Exception(value);
            }
        }

        /// <summary>
        /// Connection string for the configured database, set by SetSqlConnectionString. Most query
        /// methods build their connection from it, while ExecuteSqlCommand and ExecuteSqlCommandDS
        /// return without running anything when it is empty.
        /// </summary>
        private string sConn = String.Empty;
        private string serverName = String.Empty;
        private string serverType = String.Empty;
        private string dbName = String.Empty;
        private string userName = String.Empty;
        private string userPass = String.Empty;
        private string computerName = String.Empty;
        /// <summary>
        /// Command timeout in seconds, applied to nearly every command created here. The
        /// constructors never let a configured value below 30 stand.
        /// </summary>
        private int sqlTimeout = 30;
        /// <summary>
        /// Connection timeout in seconds, placed only into the VerifySqlStartupConnection
        /// connection strings. The constructors raise configured values below 5 to 5.
        /// </summary>
        private int sqlTimeoutConnection = 5;

        /// <summary>
        /// Reads server, database, user and password from the keys sqlServerName, sqlDatabaseName,
        /// sqlUserName and sqlUserPassword. It then reads the optional timeout and server-type keys
        /// and always finishes by building the connection string.
        /// </summary>
        public CSqlDbUtilities()
        {
            try
            {
                //Get SQL configuration info
                m_tools = new EVVETIATools();
                crypto = new Encryptor();
                readCfg = new AppSettingsReader();

                try
                {
                    // A missing hostComputerName key, or a failing lookup, falls back to resolving
                    // the loopback address instead.
                    this.computerName = m_tools.GetComputerName((string)readCfg.GetValue("hostComputerName", typeof(string)));
                }
                catch
                {
                    this.computerName = m_tools.GetComputerName("127.0.0.1");
                }

                // These four keys are read without an existence check. If one is missing, the
                // exception jumps to the outer catch: later fields keep their initial empty
                // values, but the finally block still builds a connection string from whatever was
                // read.
                this.serverName = (string)readCfg.GetValue("sqlServerName", typeof(string));
                this.dbName = (string)readCfg.GetValue("sqlDatabaseName", typeof(string));
                this.userName = (string)readCfg.GetValue("sqlUserName", typeof(string));
                this.userPass = (string)readCfg.GetValue("sqlUserPassword", typeof(string));

                // The key is tested first, because reading an absent key through readCfg would
                // throw and send control to the outer catch.
                if (!m_tools.IsAppSettingsKeyExists("sqlTimeout"))
                    this.sqlTimeout = 30;
                else
                {
                    this.sqlTimeout = (int)readCfg.GetValue("sqlTimeout", typeof(int));

                    // Values below the floor are raised to it. A configured 10 becomes 30, while
                    // 120 is kept as 120.
                    if (this.sqlTimeout < 30)
                        this.sqlTimeout = 30;
                }

                if (!m_tools.IsAppSettingsKeyExists("sqlTimeoutConnectionSeconds"))
                    this.sqlTimeoutConnection = 5;
                else
                {
                    this.sqlTimeoutConnection = (int)readCfg.GetValue("sqlTimeoutConnectionSeconds", typeof(int));

                    // Same floor rule for the connection timeout: a configured 2 becomes 5, while
                    // 15 is kept.
                    if (this.sqlTimeoutConnection < 5)
                        this.sqlTimeoutConnection = 5;
                }

                // Defaults to "SQL2005". GetSqlServerType maps only the exact text "SQL2000" to
                // the older type, so any other configured text behaves like the default.
                if (!m_tools.IsAppSettingsKeyExists("sqlServerType"))
                    this.serverType = "SQL2005";
                else
                    this.serverType = (string)readCfg.GetValue("sqlServerType", typeof(string));
            }
            catch
            {
                // Only the numeric settings and the server type are reset here. Strings read
                // before the failure, such as the server name, are kept as read.
                this.sqlTimeout = 30;
                this.sqlTimeoutConnection = 5;
                this.serverType = "SQL2005";
            }
            finally
            {
                // Runs even after a configuration failure, so sConn is always built, possibly from
                // empty server or database names.
                SetSqlConnectionString();
            }
        }

        /// <summary>
        /// Same sequence as the parameterless constructor, except that the four credential values
        /// come from the arguments instead of app settings. Timeouts and server type are still read
        /// from configuration.
        /// </summary>
        public CSqlDbUtilities(string sqlServerName, string sqlDbName, string sqlUserName, string sqlUserPassword)
        {
            try
            {
                //Get SQL configuration info
                m_tools = new EVVETIATools();
                crypto = new Encryptor();
                readCfg = new AppSettingsReader();

                try
                {
                    this.computerName = m_tools.GetComputerName((string)readCfg.GetValue("hostComputerName", typeof(string)));
                }
                catch
                {
                    this.computerName = m_tools.GetComputerName("127.0.0.1");
                }

                // Stored exactly as passed. If they do not open a connection,
                // SetSqlConnectionString tries to decrypt the user name and password and replaces
                // them with the decrypted text.
                this.serverName = sqlServerName;
                this.dbName = sqlDbName;
                this.userName = sqlUserName;
                this.userPass = sqlUserPassword;

                if (!m_tools.IsAppSettingsKeyExists("sqlTimeout"))
                    this.sqlTimeout = 30;
                else
                {
                    this.sqlTimeout = (int)readCfg.GetValue("sqlTimeout", typeof(int));

                    if (this.sqlTimeout < 30)
                        this.sqlTimeout = 30;
                }

                if (!m_tools.IsAppSettingsKeyExists("sqlTimeoutConnectionSeconds"))
                    this.sqlTimeoutConnection = 5;
                else
                {
                    this.sqlTimeoutConnection = (int)readCfg.GetValue("sqlTimeoutConnectionSeconds", typeof(int));

                    if (this.sqlTimeoutConnection < 5)
                        this.sqlTimeoutConnection = 5;
                }

                if (!m_tools.IsAppSettingsKeyExists("sqlServerType"))
                    this.serverType = "SQL2005";
                else
                    this.serverType = (string)readCfg.GetValue("sqlServerType", typeof(string));
            }
            catch
            {
                this.sqlTimeout = 30;
                this.sqlTimeoutConnection = 5;
                this.serverType = "SQL2005";
            }
            finally
            {
                SetSqlConnectionString();
            }
        }

        /// <summary>
        /// Prepares text for use inside a single-quoted T-SQL string by doubling each quote. For
        /// example, O'Neil becomes O''Neil, and null becomes an empty string.
        /// </summary>
        private static string SqlLiteral(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }

        /// <summary>
        /// Wraps a name in square brackets and doubles any closing bracket inside it. For example,
        /// a]b becomes [a]]b], and null becomes [].
        /// </summary>
        private static string SqlIdentifier(string value)
        {
            return "[" + (value == null ? string.Empty : value.Replace("]", "]]")) + "]";
        }

        /// <summary>
        /// Splits on every dot and brackets each part. For example, dbo.Versions becomes
        /// [dbo].[Versions], and a name that itself contains a dot is split as well.
        /// </summary>
        private static string SqlMultiPartIdentifier(string value)
        {
            string[] parts = (value ?? string.Empty).Split('.');
            for (int i = 0; i < parts.Length; i++)
                parts[i] = SqlIdentifier(parts[i]);
            return string.Join(".", parts);
        }

        private bool CreateSQLParametersList(ref DataTable dataParamTable, ref System.Collections.Hashtable paramsList, ref SqlParameter[] arrCmdParams)
        {
            try
            {
                // A null table can only come from the caller; GetTableStoredProcParameters returns
                // an empty table instead of null when the query yields nothing.
                if (object.Equals(dataParamTable, null))
                {
                    ThrowError = "Invalid dataParamTable";
                    return false;
                }

                DataRowCollection dataRowColl = dataParamTable.Rows;

                // With no parameter rows, arrCmdParams is left as the caller passed it.
                // QueryByStoredProc passes null, so the procedure then runs with no parameters at
                // all and no @RETURN_VALUE slot.
                if (dataRowColl.Count == 0)
                    return true;

                // One extra slot holds the return value. A procedure with two parameter rows gets
                // an array of length 3: index 0 for @RETURN_VALUE, and 1 and 2 for the rows.
                int numParams = dataRowColl.Count + 1; // plus return value
                arrCmdParams = new SqlParameter[numParams];
                SqlParameter cmdParam = null;

                string pName = String.Empty;
                Type pType = null;

                // process return value
                pName = "@RETURN_VALUE";
                int i = 0;
                // A missing return-value entry is added to the caller's hashtable as int 0.
                // Because the table is passed by reference, the caller finds the @RETURN_VALUE key
                // there afterwards.
                if (paramsList.ContainsKey(pName) == false)
                    paramsList[pName] = 0;

                // The runtime type of the stored value picks the SQL type of the return slot:
                // Int32 gives Int, Boolean gives Bit, String gives NVarChar(255) and Int64 gives
                // BigInt. Any other type, such as a decimal, throws.
                pType = paramsList[pName].GetType();
                if (pType.FullName.Equals(@"System.Int32"))
                {
                    cmdParam = new SqlParameter(pName,
                                            SqlDbType.Int,
                                            4,
                                            ParameterDirection.ReturnValue,
                                                    false, (System.Byte)0, (System.Byte)0,
                                                    string.Empty, DataRowVersion.Current, null);
                    arrCmdParams.SetValue(cmdParam, i);
                    arrCmdParams[i].Value = Convert.ToInt32(paramsList[pName]);

                }
                else if (pType.FullName.Equals(@"System.Boolean"))
                {
                    cmdParam = new SqlParameter(pName,
                                            SqlDbType.Bit,
                                            4,
                                            ParameterDirection.ReturnValue,
                                                    false, (System.Byte)0, (System.Byte)0,
                                                    string.Empty, DataRowVersion.Current, null);
                    arrCmdParams.SetValue(cmdParam, i);
                    arrCmdParams[i].Value = Convert.ToBoolean(paramsList[pName]);
                }
                else if (pType.FullName.Equals(@"System.String"))
                {
                    cmdParam = new SqlParameter(pName, SqlDbType.NVarChar,
                                                    255, ParameterDirection.ReturnValue, false,
                                                    (System.Byte)0, (System.Byte)0, string.Empty,

                                                    DataRowVersion.Current, null);
                    arrCmdParams.SetValue(cmdParam, i);
                    arrCmdParams[i].Value = Convert.ToString(paramsList[pName]);
                }
                else if (pType.FullName.Equals(@"System.Int64"))
                {
                    cmdParam = new SqlParameter(pName,
                                            SqlDbType.BigInt,
                                            8,
                                            ParameterDirection.ReturnValue,
                                                    false, (System.Byte)0, (System.Byte)0,
                                                    string.Empty, DataRowVersion.Current, null);
                    arrCmdParams.SetValue(cmdParam, i);
                    arrCmdParams[i].Value = Convert.ToInt64(paramsList[pName]);
                }
                else
                {
                    ThrowError = "CreateSQLParametersList() -> Unknown parameter type " +
                                            pType.FullName;
                    return false;
                }

                // Row parameters start at index 1, so they never overwrite the return slot.
                i++;

                // Process the rest of parameters
                foreach (DataRow row in dataRowColl)
                {
                    // Each procedure parameter must appear in the hashtable under the exact name
                    // the schema reports, including its @ prefix. The default Hashtable comparison
                    // is case-sensitive, so @Id and @ID are different keys.
                    pName = Convert.ToString(row["PARAMETER_NAME"]);
                    if (paramsList.ContainsKey(pName) == false)
                    {
                        ThrowError = "Parameter " + pName + " not found in Hashtable";
                        return false;
                    }

                    // Only the uppercase words IN, OUT and INOUT are accepted. Any other mode,
                    // including an empty one, throws.
                    string paramMode = Convert.ToString(row["PARAMETER_MODE"]);
                    ParameterDirection pDir = ParameterDirection.ReturnValue;
                    if (string.Equals(paramMode, "IN"))
                        pDir = ParameterDirection.Input;
                    else if (string.Equals(paramMode, "OUT"))
                        pDir = ParameterDirection.Output;
                    else if (string.Equals(paramMode, "INOUT"))
                        pDir = ParameterDirection.InputOutput;
                    else
                    {
                        ThrowError = "CreateSQLParametersList() -> Unknown parameter direction ";
                        return false;
                    }

                    // Only the fourteen SQL type names listed below are mapped, compared exactly
                    // as written. A parameter of any other type, for example money or
                    // uniqueidentifier, throws.
                    string paramType = Convert.ToString(row["DATA_TYPE"]);
                    SqlDbType pSqlType = SqlDbType.Variant;
                    if (string.Equals(paramType, "nvarchar"))
                        pSqlType = SqlDbType.NVarChar;
                    else if (string.Equals(paramType, "varchar"))
                        pSqlType = SqlDbType.VarChar;
                    else if (string.Equals(paramType, "int"))
                        pSqlType = SqlDbType.Int;
                    else if (string.Equals(paramType, "smallint"))
                        pSqlType = SqlDbType.SmallInt;
                    else if (string.Equals(paramType, "bit"))
                        pSqlType = SqlDbType.Bit;
                    else if (string.Equals(paramType, "float"))
                        pSqlType = SqlDbType.Float;
                    else if (string.Equals(paramType, "tinyint"))
                        pSqlType = SqlDbType.TinyInt;
                    else if (string.Equals(paramType, "datetime"))
                        pSqlType = SqlDbType.DateTime;
                    else if (string.Equals(paramType, "smalldatetime"))
                        pSqlType = SqlDbType.SmallDateTime;
                    else if (string.Equals(paramType, "bigint"))
                        pSqlType = SqlDbType.BigInt;
                    else if (string.Equals(paramType, "ntext"))
                        pSqlType = SqlDbType.NText;
                    else if (string.Equals(paramType, "decimal"))
                        pSqlType = SqlDbType.Decimal;
                    else if (string.Equals(paramType, "binary"))
                        pSqlType = SqlDbType.Binary;
                    else if (string.Equals(paramType, "varbinary"))
                        pSqlType = SqlDbType.VarBinary;
                    else
                    {
                        ThrowError = "CreateSQLParametersList() -> Unknown parameter type ";
                        return false;
                    }

                    // Chooses the size by type. An nvarchar(50) parameter gets 50 from
                    // CHARACTER_MAXIMUM_LENGTH; datetime and smalldatetime take
                    // DATETIME_PRECISION; bit is fixed at 2; every other mapped type takes
                    // NUMERIC_PRECISION.
                    int paramSize = 0;
                    if (string.Equals(paramType, "nvarchar") ||
                        string.Equals(paramType, "varchar") ||
                        string.Equals(paramType, "ntext") ||
                        string.Equals(paramType, "binary") ||
                        string.Equals(paramType, "varbinary"))
                        paramSize = Convert.ToInt32(row["CHARACTER_MAXIMUM_LENGTH"]);
                    else if (string.Equals(paramType, "smalldatetime") ||
                             string.Equals(paramType, "datetime"))
                        paramSize = Convert.ToInt32(row["DATETIME_PRECISION"]);
                    else if (string.Equals(paramType, "bit"))
                        paramSize = 2;
                    else
                        paramSize = Convert.ToInt32(row["NUMERIC_PRECISION"]);

                    // Scale and precision are left at 0 and the value at null. The value is
                    // assigned below, once it has been checked and converted.
                    cmdParam = new SqlParameter(pName, pSqlType, paramSize, pDir, false,
                                                (System.Byte)0, (System.Byte)0, string.Empty,
                                                DataRowVersion.Current, null);
                    arrCmdParams.SetValue(cmdParam, i);

                    // An empty or blank string is rejected for any non-string parameter. For
                    // example, "" passed for an int parameter throws "Invalid parameter type @x",
                    // while "" for an nvarchar parameter passes.
                    if (paramsList[pName].GetType().Name == "String")
                    {
                        string parmString = Convert.ToString(paramsList[pName]);
                        if (arrCmdParams[i].DbType != DbType.AnsiString &&
                            arrCmdParams[i].DbType != DbType.AnsiStringFixedLength &&
                            arrCmdParams[i].DbType != DbType.String &&
                            arrCmdParams[i].DbType != DbType.StringFixedLength &&
                            parmString.Trim() == string.Empty)
                        {
                            ThrowError = "Invalid parameter type " + pName;
                            return false;
                        }
                    } // verify string parameters

                    // DBNull passes through unchanged. For Int32, Int64 and Int16 parameters the
                    // value goes through Convert, so the string "42" becomes 42. Every other type,
                    // for example tinyint or decimal, receives the hashtable object as it is.
                    if (paramsList[pName].GetType().Name == "DBNull")
                        arrCmdParams[i].Value = paramsList[pName];
                    else if (arrCmdParams[i].DbType == DbType.Int32)
                        arrCmdParams[i].Value = Convert.ToInt32(paramsList[pName]);
                    else if (arrCmdParams[i].DbType == DbType.Int64)
                        arrCmdParams[i].Value = Convert.ToInt64(paramsList[pName]);
                    else if (arrCmdParams[i].DbType == DbType.Int16)
                        arrCmdParams[i].Value = Convert.ToInt16(paramsList[pName]);
                    else
                        arrCmdParams[i].Value = paramsList[pName];

                    i++;
                }

                return true;
            }

            catch (Exception errExc)
            {
                // Rethrows whatever escaped above, including the exceptions raised by ThrowError.
                throw errExc;
            }
        }



        /// <summary>
        /// Reads the parameter metadata of a stored procedure through GetDataSet, against the
        /// configured database. It returns the first result table, or an empty table when there is
        /// none.
        /// </summary>
        private DataTable GetTableStoredProcParameters(string strStoredProc)
        {
            DataSet ds = null;
            DataTable dataTable = new DataTable();

            // The procedure name is compared with SPECIFIC_NAME after SqlLiteral has doubled its
            // quotes. The selected columns are exactly those that CreateSQLParametersList reads by
            // name.
            string strSql = @"SELECT ORDINAL_POSITION,
									PARAMETER_MODE,
									IS_RESULT,
									PARAMETER_NAME,
									DATA_TYPE,
									CHARACTER_MAXIMUM_LENGTH,
									NUMERIC_PRECISION,
                                    DATETIME_PRECISION
									FROM INFORMATION_SCHEMA.PARAMETERS 
									WHERE SPECIFIC_NAME = '" + SqlLiteral(strStoredProc) + "'";
            try
            {
                ds = GetDataSet(strSql);
            }
            catch (System.Data.SqlClient.SqlException sqlExc)
            {
                string sSqlErrors = string.Empty;
                for (int i = 0; i < sqlExc.Errors.Count; i++)
                    sSqlErrors += sqlExc.Errors[i].Message +
                                  Environment.NewLine;
                ThrowError = " Database Error: " + sSqlErrors;
                return null;
            }

            // An empty DataSet leaves the new empty DataTable in place, and
            // CreateSQLParametersList treats that as a procedure without parameters.
            if (ds != null && ds.Tables.Count > 0)
                dataTable = ds.Tables[0];

            return dataTable;
        }


        /// <summary>
        /// Builds sConn from the current fields and opens a probe connection. If opening fails, it
        /// decrypts the user name and password and rebuilds sConn from the decrypted values. All
        /// exceptions stay inside this method.
        /// </summary>
        private void SetSqlConnectionString()
        {
            System.Data.SqlClient.SqlConnection sqlConnection = null;
            string dUserName = String.Empty;
            string dUserPass = String.Empty;
            try
            {
                // First attempt: the credentials are used exactly as stored, whether plain or
                // encrypted.
                this.sConn = @"Password=" + this.userPass + ";Persist Security Info=True;" +
                             "User ID=" + this.userName +
                             ";Initial Catalog=" + this.dbName +
                             ";Data Source=" + this.serverName;

                sqlConnection = new SqlConnection(this.sConn);
                // The probe decides whether decryption is tried. Any failure to open, including a
                // wrong server name, leads to the decryption branch.
                sqlConnection.Open();
            }
            catch
            {
                try
                {
                    // Each value is decrypted on its own. A result that is empty or null leaves
                    // the stored value unchanged, and a non-empty result replaces it, so later
                    // calls such as ConnectToSqlMasterDb and CreateDatabase see the decrypted
                    // text.
                    dUserName = crypto.decryptToString(this.userName);
                    if (!String.IsNullOrEmpty(dUserName))
                        this.userName = dUserName;

                    dUserPass = crypto.decryptToString(this.userPass);
                    if (!String.IsNullOrEmpty(dUserPass))
                        this.userPass = dUserPass;

                    // The string is rebuilt only when both values are non-empty. Otherwise sConn
                    // keeps the version built at the top of the method. The rebuilt string is not
                    // probed again here.
                    if (!String.IsNullOrEmpty(this.userName) && !String.IsNullOrEmpty(this.userPass))
                    {
                        this.sConn = @"Password=" + this.userPass + ";Persist Security Info=True;" +
                                     "User ID=" + this.userName +
                                     ";Initial Catalog=" + this.dbName +
                                     ";Data Source=" + this.serverName;
                    }
                }
                catch {}
            }
            finally
            {
                // The probe connection is closed if it opened and is always disposed, so
                // construction leaves no connection behind.
                if (sqlConnection != null)
                {
                    if (object.Equals(sqlConnection.State, ConnectionState.Open))
                        sqlConnection.Close();
                    sqlConnection.Dispose();
                }
            }
        }


        /// <summary>
        /// Returns an unopened connection on sConn. Each caller opens it and closes or disposes it
        /// in its own finally block.
        /// </summary>
        private SqlConnection ConnectToSqlDb()
        {
            return new System.Data.SqlClient.SqlConnection(this.sConn);
        }

        /// <summary>
        /// Same credentials as sConn but with master as the catalog, for statements that must run
        /// outside the configured database. It returns an unopened connection.
        /// </summary>
        private SqlConnection ConnectToSqlMasterDb()
        {
            string sConn = @"Password=" + this.userPass + ";Persist Security Info=True;" +
                         "User ID=" + this.userName +
                         ";Initial Catalog=master" +
                         "; Data Source=" + this.serverName;

            return new System.Data.SqlClient.SqlConnection(sConn);
        }



        /// <summary>
        /// Runs a stored procedure whose parameter values come from paramsList, keyed by parameter
        /// name. It returns the result sets and writes output values back into the same hashtable.
        /// </summary>
        public DataSet QueryByStoredProc(string strStoredProc, string strDbName,
                                            ref System.Collections.Hashtable paramsList)
        {
            DataSet dataSet = new DataSet();
            try
            {
                // A SqlException while reading the metadata comes back from
                // GetTableStoredProcParameters as a thrown Exception, not as null.
                DataTable paramsTable = GetTableStoredProcParameters(strStoredProc);
                if (object.Equals(paramsTable, null))
                {
                    string msg = "Invalid dataParamTable";
                    ThrowError = msg;
                    return null;
                }

                SqlParameter[] commandParams = null;
                // The hashtable may gain a @RETURN_VALUE entry here, as described in
                // CreateSQLParametersList.
                if (!CreateSQLParametersList(ref paramsTable, ref paramsList, ref commandParams))
                {
                    string msg = "CreateSQLParametersList() failed";
                    ThrowError = msg;
                    return null;
                }
    
                // GetDataSet copies the parameters into its own command and copies the output,
                // input-output and return values back into commandParams after filling.
                dataSet = GetDataSet(strStoredProc, commandParams);

                if (!object.Equals(dataSet, null) && !object.Equals(commandParams, null))
                {
                    // Only Output and InputOutput values return to the hashtable. The procedure's
                    // return value stays in commandParams[0], and the hashtable keeps the
                    // @RETURN_VALUE value it had before the call.
                    for (int i = 0; i < commandParams.Length; i++)
                    {
                        if ((commandParams[i].Direction == ParameterDirection.Output) ||
                            (commandParams[i].Direction == ParameterDirection.InputOutput))
                        {
                            string paramName = commandParams[i].ParameterName;
                            paramsList[paramName] = commandParams[i].Value;

                            Trace.Write(null);
                        }
                    }
                }
            }
            catch (System.Data.SqlClient.SqlException sqlExc)
            {
                string sSqlErrors = string.Empty;
                for (int i = 0; i < sqlExc.Errors.Count; i++)
                    sSqlErrors += sqlExc.Errors[i].Message + Environment.NewLine;
                // strDbName appears only in this message; it does not choose the database, which
                // always comes from sConn.
                ThrowError = " Database " + strDbName + ": " + sSqlErrors;
            }

            return dataSet;
        }

        /// <summary>
        /// Maps the configured type text to the enumeration: only "SQL2000" gives SQLServer2000,
        /// and every other value, including empty text, gives SQLServer2005.
        /// </summary>
        public EVVETIATools.SQLServerType GetSqlServerType()
        {
            this.sqlServerType = EVVETIATools.SQLServerType.SQLServer2005;
            try
            {
                if (this.serverType == "SQL2000")
                    this.sqlServerType = EVVETIATools.SQLServerType.SQLServer2000;
            }
            catch (Exception)
            {
                this.sqlServerType = EVVETIATools.SQLServerType.SQLServer2005;
            }

            return this.sqlServerType;
        }

        /// <summary>
        /// Returns the server name held by the instance; no server round trip is made.
        /// </summary>
        public string GetSqlServerName()
        {
            string sqlServerName = "";
            try
            {
                sqlServerName = this.serverName;
            }
            catch (Exception objExc)
            {
                ThrowError = "Get SQL Server name failed: " + objExc.Message;
            }
            return sqlServerName;
        }

        public string GetDbName()
        {
            string databaseName = "";
            try
            {
                databaseName = this.dbName;
            }
            catch (Exception objExc)
            {
                ThrowError = "Get database name failed: " + objExc.Message;
            }
            return databaseName;
        }

        /// <summary>
        /// After SetSqlConnectionString this may be the decrypted form of the configured value.
        /// </summary>
        public string GetSqlUserName()
        {
            string dbUser = "";
            try
            {
                dbUser = this.userName;
            }
            catch (Exception objExc)
            {
                ThrowError = "Get SQL user name failed: " + objExc.Message;
            }
            return dbUser;
        }

        /// <summary>
        /// Like the user name, this may hold the decrypted password after SetSqlConnectionString.
        /// </summary>
        public string GetSqlUserPassword()
        {
            string dbPassword = "";
            try
            {
                dbPassword = this.userPass;
            }
            catch (Exception objExc)
            {
                ThrowError = "Get SQL user password failed: " + objExc.Message;
            }
            return dbPassword;
        }


        /// <summary>
        /// Waits secondsTimeout seconds and then tries to open a connection on sConn. It returns
        /// true when opening succeeds; a failure surfaces as an exception naming the server,
        /// database and user.
        /// </summary>
        public bool VerifySqlConnection(int secondsTimeout)
        {
            bool connected = false;
            SqlConnection sqlCon = null;

            try
            {
                sqlCon = ConnectToSqlDb();

                // The wait happens before the attempt and blocks the calling thread. For example,
                // 3 sleeps 3000 ms and 0 tries at once.
                Thread.Sleep(secondsTimeout * 1000);
                sqlCon.Open();
                connected = true;
            }
            catch (Exception objExc)
            {
                ThrowError = "Cannot connect to SQL Server:" + this.serverName +
                                       "; database:" + this.dbName +
                                       "; user:" + this.userName + ". " +
                                       objExc.Message;
            }
            finally
            {
                if (sqlCon != null)
                {
                    if (object.Equals(sqlCon.State, ConnectionState.Open))
                        sqlCon.Close();
                    sqlCon.Dispose();
                }
            }

            return connected;
        }


        /// <summary>
        /// Opens a connection with the configured credentials and a short connection timeout, then
        /// closes it again.
        /// </summary>
        public bool VerifySqlStartupConnection()
        {
            bool connected = false;
            string sqlStartupCon = string.Empty;
            SqlConnection sqlCon = null;

            try
            {
                // The added Connection Timeout makes an unreachable server fail after
                // sqlTimeoutConnection seconds, at least 5, instead of the driver default.
                sqlStartupCon = @"Password=" + userPass + ";Persist Security Info=True;" +
                                "User ID=" + userName +
                                ";Initial Catalog=" + dbName +
                                ";Data Source=" + serverName +
                                ";Connection Timeout=" + this.sqlTimeoutConnection.ToString();

                sqlCon = new SqlConnection(sqlStartupCon);
                sqlCon.Open();
                connected = true;
            }
            catch (Exception objExc)
            {
                // Once bErrorLogged is true, a failed attempt returns false without any exception.
                if (!this.bErrorLogged)
                {
                    ThrowError = "Cannot connect to SQL Server:" + this.serverName +
                                        "; database:" + this.dbName +
                                        "; user:" + this.userName + ". " +
                                        objExc.Message;
                    this.bErrorLogged = true;
                }
            }
            finally
            {
                if (sqlCon != null)
                {
                    if (object.Equals(sqlCon.State, ConnectionState.Open))
                        sqlCon.Close();
                    sqlCon.Dispose();
                }
            }

            return connected;
        }

        /// <summary>
        /// Checks the given credentials instead of the stored ones, and also requires that the
        /// named database reports state 0 in sys.databases. The code's own comment marks that state
        /// as online.
        /// </summary>
        public bool VerifySqlStartupConnection(string serverName, string dbName, string userName, string userPass)
        {
            bool connected = false;
            string sqlStartupCon = string.Empty;
            SqlConnection sqlCon = null;
            
            try
            {
                sqlStartupCon = @"Password=" + userPass + ";Persist Security Info=True;" +
                                "User ID=" + userName +
                                ";Initial Catalog=" + dbName +
                                ";Data Source=" + serverName +
                                ";Connection Timeout=" + this.sqlTimeoutConnection.ToString();

                sqlCon = new SqlConnection(sqlStartupCon);
                sqlCon.Open();

                // The database name is sent as a parameter, so no quoting is needed. A null name
                // is sent as an empty string.
                string cmd = "SELECT state FROM sys.databases WHERE name = @dbName";
                SqlCommand sqlcmd = new SqlCommand(cmd, sqlCon);
                sqlcmd.Parameters.AddWithValue("@dbName", (object)dbName ?? string.Empty);
                object retObj = sqlcmd.ExecuteScalar();
                // No row, for a missing database, gives null and a false result without any
                // exception. A state other than 0 also returns false.
                if (retObj != null && Convert.ToInt32(retObj) == 0) // Online
                    connected = true; 
            }
            catch (Exception objExc)
            {
                if (!this.bErrorLogged)
                {
                    // The flag is set before the throw, so the next failure in either overload
                    // returns false quietly.
                    bErrorLogged = true;
                    ThrowError = "Cannot connect to SQL Server:" + serverName +
                                        "; database:" + dbName +
                                        "; user:" + userName + ". " +
                                        objExc.Message;
                }
            }
            finally
            {
                if (sqlCon != null)
                {
                    if (object.Equals(sqlCon.State, ConnectionState.Open))
                        sqlCon.Close();
                    sqlCon.Dispose();
                }
            }

            return connected;
        }



        /// <summary>
        /// Finds the folder two levels above the primary data file of master. For example,
        /// D:\Sql\Data\master.mdf becomes D:\Sql\Data and then D:\Sql. AttachDatabase and
        /// CleanupDbLogFile append \Data\ to this result.
        /// </summary>
        public string GetSqlDirectory(EVVETIATools.SQLServerType SqlServerType)
        {
            string sqlDataFolder = string.Empty;
            string tempf1 = string.Empty;
            string tempf2 = string.Empty;

            try
            {
                switch (SqlServerType)
                {
                    case EVVETIATools.SQLServerType.SQLServer2000:
                        // The older-server branch reads the catalog table sysfiles, because the
                        // newer catalog view is not available there.
                        tempf1 = GetSQLServerFolder("select top 1 [filename] FROM [sysfiles] where fileid=1");
                        tempf2 = Path.GetDirectoryName(tempf1);
                        sqlDataFolder = Path.GetDirectoryName(tempf2);
                        break;

                    case EVVETIATools.SQLServerType.SQLServer2005:
                        // Takes the physical path of the first file row the query selects for
                        // master, because GetSQLServerFolder connects to master.
                        tempf1 = GetSQLServerFolder("select top 1 physical_name from sys.database_files where type = 0");
                        tempf2 = Path.GetDirectoryName(tempf1);
                        sqlDataFolder = Path.GetDirectoryName(tempf2);
                        break;
                }

            }
            catch (Exception objExc)
            {
                ThrowError = "Get SQL Server path from registry failed: " + objExc.Message;
            }

            return sqlDataFolder;
        }

        /// <summary>
        /// Runs a scalar query against master and returns its first value as text. It returns an
        /// empty string when the query yields no row.
        /// </summary>
        public string GetSQLServerFolder(string sSQL)
        {
            string sRetVal = string.Empty;
            string sErr = string.Empty;
            // The master connection makes the file queries in GetSqlDirectory describe master's
            // files rather than those of the configured database.
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlMasterDb();
            System.Data.SqlClient.SqlCommand dbcmd = new System.Data.SqlClient.SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                object obj = (object)dbcmd.ExecuteScalar();
                if (obj != null)
                    sRetVal = obj.ToString();
            }
            catch (Exception objExc)
            {
                sErr = "GetSQLServerFolder failed: " + objExc.Message;
            }
            finally
            {
                if (dbcmd != null)
                    dbcmd.Dispose();
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                // The message is thrown from finally, after the command and connection have been
                // disposed.
                if (sErr != string.Empty)
                    ThrowError = sErr;
            }
            return sRetVal;
        }

        /// <summary>
        /// Runs any SQL text against the configured database and returns every result set in a new
        /// DataSet. Any failure becomes an Exception whose message ends with the command text.
        /// </summary>
        public DataSet GetDataSet(string sSQL)
        {
            DataSet dataSet = new DataSet();

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlDataAdapter dbda = new System.Data.SqlClient.SqlDataAdapter(sSQL, dbCon);
            // Uses the instance timeout, which starts at 30 seconds or more and can be raised by
            // the five-argument RestoreDatabase.
            dbda.SelectCommand.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                dbda.Fill(dataSet);
            }
            catch (Exception objExc)
            {
                sErr = "Get data set from sql query failed: " + objExc.Message + " Cmd: " + sSQL;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbda != null)
                    dbda.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return dataSet;
        }

        /// <summary>
        /// Same as the one-argument version, but the timeout applies to this call only and leaves
        /// sqlTimeout unchanged. Its error message does not include the SQL text.
        /// </summary>
        public DataSet GetDataSet(string sSQL, int sqlCommandTimeoutSeconds)
        {
            DataSet dataSet = new DataSet();

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlDataAdapter dbda = new System.Data.SqlClient.SqlDataAdapter(sSQL, dbCon);
            dbda.SelectCommand.CommandTimeout = sqlCommandTimeoutSeconds;

            try
            {
                dbCon.Open();
                dbda.Fill(dataSet);
            }
            catch (Exception objExc)
            {
                sErr = "Get data set from sql query failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbda != null)
                    dbda.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return dataSet;
        }

        /// <summary>
        /// Runs a stored procedure with a copy of each given parameter, fills a DataSet, and copies
        /// output, input-output and return values back into spParams.
        /// </summary>
        public DataSet GetDataSet(string spName, SqlParameter[] spParams)
        {
            DataSet dataSet = new DataSet();

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlDataAdapter dbda = new System.Data.SqlClient.SqlDataAdapter(spName, dbCon);
            dbda.SelectCommand.CommandType = CommandType.StoredProcedure;
            dbda.SelectCommand.CommandTimeout = this.sqlTimeout;
            try
            {
                dbCon.Open();

                if (spParams != null)
                {
                    for (int i = 0; i < spParams.Length; i++)
                    {
                        // Fresh SqlParameter objects are added because one SqlParameter cannot
                        // belong to two parameter collections. Copying leaves the caller's objects
                        // free for reuse.
                        dbda.SelectCommand.Parameters.Add(new SqlParameter(spParams[i].ParameterName, spParams[i].SqlDbType, spParams[i].Size, spParams[i].Direction, false,
                                                                          0, 0,
                                                                          string.Empty, DataRowVersion.Default, spParams[i].Value));
                    }
                }

                dbda.Fill(dataSet);

                if (spParams != null)
                {
                    SqlCommand command = dbda.SelectCommand;

                    for (int i = 0; i < spParams.Length; i++)
                    {
                        // Matching by index works because the copies were added in the same order
                        // as spParams. For example, the value in Parameters[0] goes back to
                        // spParams[0].
                        if ((command.Parameters[i].Direction == ParameterDirection.Output) ||
                            (command.Parameters[i].Direction == ParameterDirection.InputOutput) ||
                            (command.Parameters[i].Direction == ParameterDirection.ReturnValue))
                        {
                            spParams[i].Value = command.Parameters[i].Value;
                        }
                    }
                }
            }
            catch (System.Data.SqlClient.SqlException sqlExc)
            {
                // SqlException objects leave the method unchanged, so callers can read the server
                // error list. Any other exception is wrapped in a message naming the procedure.
                throw sqlExc;
            }
            catch (Exception objExc)
            {
                sErr = "Get data set from stored-procedure " + spName + " failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbda != null)
                    dbda.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return dataSet;
        }

        /// <summary>
        /// Returns the first column of the first row as text, or an empty string when there are no
        /// rows. A database NULL also yields an empty string.
        /// </summary>
        public string GetScalar(string sSQL)
        {
            string sRetVal = string.Empty;

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlCommand dbcmd = new System.Data.SqlClient.SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                object obj = (object)dbcmd.ExecuteScalar();
                if (obj != null)
                    sRetVal = obj.ToString();
            }
            catch (Exception objExc)
            {
                sErr = "Get scalar from sql query failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return sRetVal;
        }



        /// <summary>
        /// Runs SQL text with ExecuteNonQuery and returns its count. Statements that change no
        /// rows, such as BACKUP or ALTER DATABASE, usually report -1, which callers here treat as
        /// success.
        /// </summary>
        public int ExecuteSqlStatement(string sSQL)
        {
            int iLinesAffected = 0;

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlCommand dbcmd = new System.Data.SqlClient.SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                iLinesAffected = dbcmd.ExecuteNonQuery();
            }
            catch (Exception objExc)
            {
                sErr = "Execute sql string failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return iLinesAffected;
        }

        /// <summary>
        /// Runs a copy of the given command, with the same text, type and parameters, on a new
        /// connection. Output values stay on the internal copy and never reach sqlCom.
        /// </summary>
        public int ExecuteSqlStatement(SqlCommand sqlCom)
        {
            int iLinesAffected = 0;

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlCommand dbcmd = new System.Data.SqlClient.SqlCommand(sqlCom.CommandText, dbCon);
            dbcmd.CommandType = sqlCom.CommandType;
            dbcmd.CommandTimeout = this.sqlTimeout;


            try
            {
                dbCon.Open();
                CopyParameters(sqlCom, dbcmd);
                iLinesAffected = dbcmd.ExecuteNonQuery();
            }
            catch (Exception objExc)
            {
                sErr = "Execute sql command failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return iLinesAffected;
        }

        /// <summary>
        /// Runs the caller's own command on a new connection, so its output parameters can be read
        /// after return. Exceptions pass through unchanged, and -1 comes back without running
        /// anything when sConn is empty.
        /// </summary>
        public int ExecuteSqlCommand(ref SqlCommand sqlCom)
        {
            int linesAffected = -1;

            if (this.sConn == String.Empty)
                return linesAffected;
            
            using (System.Data.SqlClient.SqlConnection dbCon = new System.Data.SqlClient.SqlConnection(this.sConn))
            {
                // The command keeps a reference to this connection after the using block has
                // disposed it.
                sqlCom.Connection = dbCon;
                sqlCom.CommandTimeout = this.sqlTimeout;

                dbCon.Open();

                linesAffected = sqlCom.ExecuteNonQuery();
            }

            return linesAffected;
        }

        /// <summary>
        /// Fills a new DataSet from the caller's command on a fresh connection. It returns an empty
        /// DataSet without running anything when sConn is empty.
        /// </summary>
        public DataSet ExecuteSqlCommandDS(ref SqlCommand sqlCom)
        {
            DataSet ds = new DataSet();


            if (this.sConn == String.Empty)
                return ds;
            sqlCom.CommandTimeout = this.sqlTimeout;


            using (System.Data.SqlClient.SqlDataAdapter dbda = new SqlDataAdapter(sqlCom))
            {
                using (System.Data.SqlClient.SqlConnection dbCon = new System.Data.SqlClient.SqlConnection(this.sConn))
                {
                // The adapter holds the same command object, so setting the connection here after
                // creating the adapter still takes effect.
                sqlCom.Connection = dbCon;

                // Fill opens the closed connection itself and closes it again when finished.
                dbda.Fill(ds);
                }
            }

            return ds;
        }

        // Adds to the command a copy of each parameter of the given one: name, type, size, direction and value.
        private static void CopyParameters(SqlCommand source, SqlCommand target)
        {
            for (int i = 0; i < source.Parameters.Count; i++)
            {
                target.Parameters.Add(new SqlParameter(source.Parameters[i].ParameterName, source.Parameters[i].SqlDbType, source.Parameters[i].Size, source.Parameters[i].Direction, false,
                                                       0, 0,
                                                       string.Empty, DataRowVersion.Default, source.Parameters[i].Value));
            }
        }

        /// <summary>
        /// Runs a copy of the command and adds its rows to a new table in the caller's DataSet. A
        /// null DataSet returns false without running anything.
        /// </summary>
        public bool ExecuteSqlCommandInDS(SqlCommand sqlCom, ref DataSet ds)
        {
            if (ds == null)
                return false;

            bool OK = true;

            string sErr = string.Empty;
            System.Data.SqlClient.SqlConnection dbCon = ConnectToSqlDb();
            System.Data.SqlClient.SqlCommand dbcmd = new System.Data.SqlClient.SqlCommand(sqlCom.CommandText, dbCon);
            dbcmd.CommandType = sqlCom.CommandType;
            dbcmd.CommandTimeout = this.sqlTimeout;


            try
            {
                dbCon.Open();
                CopyParameters(sqlCom, dbcmd);
                using (System.Data.SqlClient.SqlDataAdapter dbda = new SqlDataAdapter(dbcmd))
                {
                    // The table name counts the existing tables: a DataSet holding two tables gets
                    // a new table named tbl2.
                    string sTable = @"tbl" + ds.Tables.Count.ToString();
                    ds.Tables.Add(sTable);

                    dbda.Fill(ds, sTable);
                }
            }
            catch (Exception objExc)
            {
                sErr = "Execute sql command failed: " + objExc.Message;
                OK = false;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Runs a stored procedure with copied parameters and fills the caller's DataSet, creating
        /// the DataSet when null is passed. Output and input-output values are copied back into
        /// spParams.
        /// </summary>
        public bool ExecuteStoredProcInDS(string spName, SqlParameter[] spParams, ref DataSet ds)
        {
            System.Data.SqlClient.SqlConnection sqlConn = this.ConnectToSqlDb();

            System.Data.SqlClient.SqlCommand sqlCmd = new System.Data.SqlClient.SqlCommand(spName, sqlConn);
            sqlCmd.CommandType = CommandType.StoredProcedure;
            sqlCmd.CommandTimeout = this.sqlTimeout;

            SqlDataAdapter da = null;
            bool OK = true;
            string sErr = string.Empty;

            try
            {

                // Because ds is passed by reference, a DataSet created here replaces the caller's
                // null.
                if (ds == null)
                    ds = new DataSet();
                sqlConn.Open();

                if (spParams != null)
                {
                    for (int i = 0; i < spParams.Length; i++)
                    {
                        sqlCmd.Parameters.Add(new SqlParameter(spParams[i].ParameterName, spParams[i].SqlDbType, spParams[i].Size, spParams[i].Direction, false,
                                                                  0, 0,
                                                                  string.Empty, DataRowVersion.Default, spParams[i].Value));
                    }
                }

                da = new SqlDataAdapter(sqlCmd);
                da.Fill(ds);

                if (spParams != null)
                {
                    for (int i = 0; i < spParams.Length; i++)
                    {
                        // Unlike GetDataSet, return-value parameters are not copied back here.
                        if ((sqlCmd.Parameters[i].Direction == ParameterDirection.Output) ||
                            (sqlCmd.Parameters[i].Direction == ParameterDirection.InputOutput))
                        {
                            spParams[i].Value = sqlCmd.Parameters[i].Value;
                        }
                    }
                }
            }
            catch (Exception objExc)
            {
                // The false result is followed by the throw in finally, so callers see the failure
                // as an exception.
                OK = false;
                sErr = "Execute stored-procedure " + spName + " failed: " + objExc.Message;
            }
            finally
            {
                if (sqlConn != null)
                {
                    if (object.Equals(sqlConn.State, ConnectionState.Open))
                        sqlConn.Close();
                    sqlConn.Dispose();
                }

                if (sqlCmd != null)
                    sqlCmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        public int ExecuteStoredProc(string spName, SqlParameter[] spParams)
        {
            int result = -1;

            System.Data.SqlClient.SqlConnection sqlConn = this.ConnectToSqlDb();

            System.Data.SqlClient.SqlCommand sqlCmd = new System.Data.SqlClient.SqlCommand(spName, sqlConn);
            sqlCmd.CommandType = CommandType.StoredProcedure;
            sqlCmd.CommandTimeout = this.sqlTimeout;

            string sErr = string.Empty;

            try
            {
                sqlConn.Open();

                if (spParams != null)
                {
                    for (int i = 0; i < spParams.Length; i++)
                    {
                        sqlCmd.Parameters.Add(new SqlParameter(spParams[i].ParameterName, spParams[i].SqlDbType, spParams[i].Size, spParams[i].Direction, false,
                                                                          0, 0,
                                                                          string.Empty, DataRowVersion.Default, spParams[i].Value));
                    }
                }

                sqlCmd.ExecuteNonQuery();
                // A procedure that ends with RETURN 5 and was given a @RETURN_VALUE parameter
                // yields 5. The cast requires that parameter's value to be an Int32.
                result = sqlCmd.Parameters.Contains("@RETURN_VALUE") ? (int)sqlCmd.Parameters["@RETURN_VALUE"].Value : 0;


                if (spParams != null)
                {
                    for (int i = 0; i < spParams.Length; i++)
                    {
                        if ((sqlCmd.Parameters[i].Direction == ParameterDirection.Output) ||
                            (sqlCmd.Parameters[i].Direction == ParameterDirection.InputOutput))
                        {
                            spParams[i].Value = sqlCmd.Parameters[i].Value;
                        }
                    }
                }
            }
            catch (System.Data.SqlClient.SqlException sqlExc)
            {
                throw sqlExc;
            }
            catch (Exception objExc)
            {
                sErr = "Execute stored-procedure " + spName + " failed: " + objExc.Message;
                // A failure that happens after a 0 return value was read is still reported as -1.
                if (result == 0)
                    result = -1;
            }
            finally
            {
                if (sqlConn != null)
                {
                    if (object.Equals(sqlConn.State, ConnectionState.Open))
                        sqlConn.Close();
                    sqlConn.Dispose();
                }

                if (sqlCmd != null)
                    sqlCmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return result;
        }

        /// <summary>
        /// Prefixes the database name with the default-schema form. For example, db Sales and
        /// procedure usp give Sales..usp.
        /// </summary>
        public int ExecuteStoredProc(string db, string spName, SqlParameter[] spParams)
        {
            return ExecuteStoredProc(db + ".." + spName, spParams);
        }

        /// <summary>
        /// Creates a database in master with explicit data and log files. Any existing files at
        /// those paths are moved aside or deleted first.
        /// </summary>
        public bool CreateDatabase(string db, string datFile, string logFile)
        {
            bool OK = false;
            string sConn = @"Password=" + userPass + ";Persist Security Info=True;" +
                                "User ID=" + userName +
                                ";Initial Catalog=master;" +
                                "Data Source=" + serverName;

            SqlConnection dbCon = new SqlConnection(sConn);
            // The database and logical file names are bracketed, and the paths are quoted as
            // literals. The data file starts at 10 MB and the log at 5 MB, both growing by 10%
            // without limit.
            string sSQL = @"USE master CREATE DATABASE " + SqlIdentifier(db) + " ON " +
                          " ( NAME = " + SqlIdentifier(db + "_dat") + ", FILENAME = '" +
                                            SqlLiteral(datFile) + "', " +
                          " SIZE = 10, MAXSIZE = UNLIMITED," +
                          "FILEGROWTH = 10% ) LOG ON " +
                          " ( NAME = " + SqlIdentifier(db + "_log") + ", FILENAME = '" +
                                                 SqlLiteral(logFile) + "', " +
                          " SIZE = 5MB,MAXSIZE = UNLIMITED,FILEGROWTH = 10% )";

            SqlCommand dbcmd = new SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            string sErr = string.Empty;
            try
            {
                // These file operations run on the machine executing this code. The server reads
                // the same paths when it creates the files.
                FileInfo fi = new FileInfo(datFile);
                if (fi.Exists)
                {
                    // The old data file is kept as a copy whose name is the original path plus a
                    // space, the date as yyyyMMdd, another space and the time as HHmmss.
                    fi.CopyTo(datFile + DateTime.Now.ToString(" yyyyMMdd HHmmss"), true);
                    fi.Delete();
                }

                FileInfo fiLog = new FileInfo(logFile);
                if (fiLog.Exists)
                    fiLog.Delete();

                dbCon.Open();
                dbcmd.ExecuteNonQuery();

                OK = true;

            }
            catch (System.Data.SqlClient.SqlException sqlExc)
            {
                // Server errors pass through unchanged, while file errors become a "Create
                // database failed" message.
                throw sqlExc;
            }
            catch (Exception objExc)
            {
                sErr = "Create database failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Writes a full backup of db to bkpFile, and WITH INIT overwrites any backup sets already
        /// in that file. Failures surface as exceptions from ExecuteSqlStatement.
        /// </summary>
        public bool BackupDatabase(string db, string bkpFile)
        {
            bool OK = false;

            string sSql = @"USE master BACKUP DATABASE " + SqlIdentifier(db) +
                          " TO  DISK =  N'" + SqlLiteral(bkpFile) + "'" + " WITH INIT , NOSKIP";

            this.ExecuteSqlStatement(sSql);
            OK = true;

            return OK;
        }

        /// <summary>
        /// Restores without clearing the connection pools.
        /// </summary>
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType)
        {
            return RestoreDatabase(db, restoreFile, SqlServerType, false);
        }

        /// <summary>
        /// Restores db from a backup file through the connection on sConn. It returns false only
        /// when the statement reports exactly 0 rows.
        /// </summary>
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, bool clearPool)
        {
            bool OK = false;
            string sql = "";

            try
            {
                // Clearing all pools drops idle pooled connections of this process, so they do not
                // keep the database in use during the restore.
                if (clearPool)
                    System.Data.SqlClient.SqlConnection.ClearAllPools();

                sql = "USE master RESTORE DATABASE " + SqlIdentifier(db) + " FROM DISK = N'" + SqlLiteral(restoreFile) + "'";
                // WITH REPLACE is appended only for the newer server type.
                if (SqlServerType == EVVETIATools.SQLServerType.SQLServer2005)
                    sql = sql + " WITH REPLACE";

                // The -1 that ExecuteSqlStatement usually reports for RESTORE counts as success.
                int linesAffected = this.ExecuteSqlStatement(sql);
                if (linesAffected == 0)
                    OK = false;
                else
                    OK = true;
            }
            catch (Exception objExc)
            {
                ThrowError = "Restore database failed: " + sql.ToString() + " " + objExc.Message;
            }

            return OK;
        }

        /// <summary>
        /// Restores inside one batch. The batch puts the database into single-user mode, rolling
        /// back other sessions, restores it, and then switches it back to multi-user.
        /// </summary>
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, bool clearPool, int iCmdTimeOut)
        {
            bool OK = false;
            string sql = "";

            try
            {
                if (clearPool)
                    System.Data.SqlClient.SqlConnection.ClearAllPools();

                sql = "USE master;ALTER DATABASE " + SqlIdentifier(db) + " SET SINGLE_USER WITH ROLLBACK IMMEDIATE;" +
                    "RESTORE DATABASE " + SqlIdentifier(db) + " FROM DISK = N'" + SqlLiteral(restoreFile) + "'";
                if (SqlServerType == EVVETIATools.SQLServerType.SQLServer2005)
                    sql = sql + " WITH REPLACE;";

                sql = sql + "ALTER DATABASE " + SqlIdentifier(db) + " SET MULTI_USER;";

                // The timeout only grows, and it stays on the instance. Passing 600 when
                // sqlTimeout is 30 leaves 600 for every later command of this object.
                if (iCmdTimeOut > this.sqlTimeout)
                    this.sqlTimeout = iCmdTimeOut;

                int linesAffected = this.ExecuteSqlStatement(sql);
                if (linesAffected == 0)
                    OK = false;
                else
                    OK = true;
            }
            catch (Exception objExc)
            {
                ThrowError = "Restore database failed: " + sql.ToString() + " " + objExc.Message;
            }

            return OK;
        }

        /// <summary>
        /// Lists server sessions with sp_who and kills each one whose database name equals db. It
        /// returns true once the list has been processed.
        /// </summary>
        public bool KillActiveConnections(string db)
        {
            bool OK = false;

            string sSQL = "use master exec sp_who";
            DataSet ds = new DataSet();
            try
            {
                // GetDataSet has already closed its own connection by the time the kills run.
                ds = GetDataSet(sSQL);
                if (ds.Tables[0].Rows.Count > 0)
                {
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        // The comparison is exact and case-sensitive, so a session shown as sales
                        // does not match db Sales.
                        if (ds.Tables[0].Rows[i]["dbname"].ToString() == db)
                        {
                            // The unboxing requires that sp_who reports the spid as a 16-bit
                            // value.
                            short spid = (short)ds.Tables[0].Rows[i]["spid"];
                            sSQL = "use master kill " + spid.ToString();
                            ExecuteSqlStatement(sSQL);
                        }
                    }
                }

                OK = true;
            }
            catch (Exception objExc)
            {
                ThrowError = "Kill active connections failed: " + objExc.Message;
            }

            return OK;
        }

        /// <summary>
        /// Looks up db in master's sysdatabases and returns true when at least one row matches.
        /// </summary>
        public bool DatabaseExists(string db)
        {
            bool OK = false;


            string sErr = string.Empty;

            string cmd = @"Password=" + userPass + ";Persist Security Info=True;" +
                            "User ID=" + userName +
                            ";Initial Catalog=master;" +
                            "Data Source=" + serverName;

            SqlConnection dbCon = new SqlConnection(cmd);

            string sSQL = "USE master SELECT * FROM sysdatabases WHERE name = @dbName";
            SqlDataAdapter dbda = new SqlDataAdapter(sSQL, dbCon);
            // The name is passed as a parameter, and null is sent as an empty string.
            dbda.SelectCommand.Parameters.AddWithValue("@dbName", (object)db ?? string.Empty);
            DataSet ds = new DataSet();
            dbda.SelectCommand.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                dbda.Fill(ds);

                if (ds.Tables[0].Rows.Count > 0)
                    OK = true;
            }
            catch (Exception objExc)
            {
                sErr = "Detect if the database exists failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (ds != null)
                    ds.Dispose();

                if (dbda != null)
                    dbda.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Attaches db from a data file named after the database in the server's Data folder. Only
        /// the data file is named in the call.
        /// </summary>
        public bool AttachDatabase(string db, EVVETIATools.SQLServerType SqlServerType)
        {
            bool OK = false;

            string sErr = string.Empty;

            string sConn = @"Password=" + userPass + ";Persist Security Info=True;" +
                            "User ID=" + userName +
                            ";Initial Catalog=master;" +
                            "Data Source=" + serverName;

            SqlConnection dbCon = new SqlConnection(sConn);
            string sSqlDir = GetSqlDirectory(SqlServerType);
            // With a server folder of D:\Sql and db Sales, this gives D:\Sql\Data\Sales.mdf.
            string sDataFile = sSqlDir + @"\Data\" + db + ".mdf";
            string sSQL = @"USE master EXEC sp_attach_db @dbname = N'" + SqlLiteral(db) + "',@filename1 = N'" + SqlLiteral(sDataFile) + "'";

            SqlCommand dbcmd = new SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            try
            {
                dbCon.Open();
                dbcmd.ExecuteNonQuery();

                OK = true;
            }
            catch (Exception objExc)
            {
                sErr = "Attach database failed: " + objExc.Message;

            }
            finally
            {
                if (dbCon != null)
                {
                    if (object.Equals(dbCon.State, ConnectionState.Open))
                        dbCon.Close();
                    dbCon.Dispose();
                }

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Drops db through ExecuteSqlStatement and returns true if no exception occurred.
        /// </summary>
        public bool DeleteDatabase(string db)
        {
            bool OK = false;


            SqlConnection dbCon = this.ConnectToSqlDb();
            // USE master moves the session out of the target database, because a database cannot
            // be dropped while the dropping session is using it.
            string sSQL = "USE master DROP DATABASE " + SqlIdentifier(db);

            SqlCommand dbcmd = new SqlCommand(sSQL, dbCon);
            dbcmd.CommandTimeout = this.sqlTimeout;

            string sErr = string.Empty;
            try
            {
                ExecuteSqlStatement(sSQL);

                OK = true;
            }
            catch (Exception objExc)
            {
                sErr = "Delete database failed: " + objExc.Message;
            }
            finally
            {
                if (dbCon != null)
                    dbCon.Dispose();

                if (dbcmd != null)
                    dbcmd.Dispose();

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Detaches db and reports success by checking afterwards that DatabaseExists no longer
        /// finds it.
        /// </summary>
        public bool DetachDatabase(string db)
        {
            bool OK = false;

            string sSQL = string.Format("USE master EXEC sp_detach_db '{0}', 'true', 'false'", SqlLiteral(db));
            ExecuteSqlStatement(sSQL);

            if (!this.DatabaseExists(db))
                OK = true;

            return OK;
        }

        /// <summary>
        /// Removes a database's log file: kill sessions, detach, delete both possible log file
        /// names, then reattach only the data file. Each step is recorded in sel so an error
        /// message names the step that failed.
        /// </summary>
        public bool CleanupDbLogFile(string db, EVVETIATools.SQLServerType SqlServerType)
        {
            bool OK = false;

            // sel holds the step in progress: 1 kill, 2 detach, 3 file delete, 4 attach. It stays
            // 0 only before the first step.
            int sel = 0;
            string sErr = string.Empty;

            try
            {
                sel = 1;
                KillActiveConnections(db);

                sel = 2;
                DetachDatabase(db);

                sel = 3;
                // For db Sales under D:\Sql, the files checked are D:\Sql\Data\Sales.ldf and
                // D:\Sql\Data\Sales_log.ldf.
                string sqlDataFolder = this.GetSqlDirectory(SqlServerType) + "\\Data\\" + db;

                FileInfo fl = new FileInfo(sqlDataFolder + ".ldf");
                if (fl.Exists)
                    fl.Delete();

                FileInfo fll = new FileInfo(sqlDataFolder + "_log.ldf");
                if (fll.Exists)
                    fll.Delete();

                sel = 4;
                // The return value of AttachDatabase is not checked, so only an exception stops OK
                // from becoming true.
                this.AttachDatabase(db, SqlServerType);

                OK = true;
            }
            catch (Exception objExc)
            {
                switch (sel)
                {
                    case 1:
                        sErr = "Cleanup database log file failed - Kill the active connections: " + objExc.Message;
                        break;
                    case 2:
                        sErr = "Cleanup database log file failed - Detach database: " + objExc.Message;
                        break;
                    case 3:
                        sErr = "Cleanup database log file failed - Delete database log file: " + objExc.Message;
                        break;
                    case 4:
                        sErr = "Cleanup database log file failed - Attach database: " + objExc.Message;
                        break;
                    default:
                        sErr = objExc.Message;
                        break;
                }

                if (sErr != string.Empty)
                    ThrowError = sErr;
            }

            return OK;
        }

        /// <summary>
        /// Shrinks the database in place: it switches to simple recovery, runs DBCC SHRINKDATABASE,
        /// then sets full recovery again, all in one batch on sConn.
        /// </summary>
        public bool CleanupDbLogFile(string db)
        {
            bool OK = false;

            string sSQL = @"ALTER DATABASE " + SqlIdentifier(db) + " SET RECOVERY SIMPLE " +
                          " DBCC SHRINKDATABASE (" + SqlIdentifier(db) + ") " +
                          "ALTER DATABASE " + SqlIdentifier(db) + " SET RECOVERY FULL";

            ExecuteSqlStatement(sSQL);

            OK = true;


            return OK;
        }

        /// <summary>
        /// Takes db offline and rolls back open transactions in other sessions immediately.
        /// </summary>
        public bool SetDatabaseOffline(string db)
        {
            bool OK = false;

            string cmd = string.Format("USE master ALTER DATABASE {0} SET OFFLINE WITH ROLLBACK IMMEDIATE", SqlIdentifier(db));
            ExecuteSqlStatement(cmd);
            OK = true;

            return OK;
        }

        /// <summary>
        /// Reads the status number of db from master's sysdatabases and turns a few exact values
        /// into labels. Any other number is returned as plain digits.
        /// </summary>
        public string GetDatabaseStatus(string db)
        {
            string dbStatus = "";
            long sqlStatus = 0;

            string cmd = string.Format("USE master SELECT status FROM sysdatabases WHERE name = '" + SqlLiteral(db) + "'");
            object obj = GetScalar(cmd);
            // GetScalar returns an empty string when db has no row, so the status stays 0 and the
            // result is the text "0".
            if (obj != null && obj.ToString() != string.Empty)
                sqlStatus = Convert.ToInt64(obj);

            // Only exact matches get a label. A value of 24 matches no case and returns "24".
            switch (sqlStatus)
            {
                case 1:
                    dbStatus = "1: autoclose";
                    break;
                case 4:
                    dbStatus = "4: select into";
                    break;
                case 8:
                    dbStatus = "8: trunc. log on chkpt.";
                    break;
                case 16:
                    dbStatus = "16: torn page detection";
                    break;
                case 32:
                    dbStatus = "32: loading";
                    break;
                case 64:
                    dbStatus = "64: pre recovery";
                    break;
                case 128:
                    dbStatus = "128: recovering";
                    break;
                case 256:
                    dbStatus = "256: pre recovery";
                    break;
                case 512:
                    dbStatus = "512: offline";
                    break;
                case 1024:
                    dbStatus = "1024: read only";
                    break;
                case 2048:
                    dbStatus = "2048: dbo use only";
                    break;
                case 4096:
                    dbStatus = "4096: single user";
                    break;
                case 32768:
                    dbStatus = "32768: emergency mode";
                    break;
                case 4194304:
                    dbStatus = "4194304: 4autoshrink";
                    break;
                case 1073741824:
                    dbStatus = "1073741824: cleanly shutdown";
                    break;
                default:
                    dbStatus = sqlStatus.ToString();
                    break;
            }

            return dbStatus;
        }



        /// <summary>
        /// Uses the database name the instance was configured with.
        /// </summary>
        public bool UpdateDatabase(string inFile, string outFile, ref string outError)
        {
            return UpdateDatabase(this.GetDbName(), inFile, outFile, ref outError);
        }

        /// <summary>
        /// Calls spUpdateDatabase with the server name, database and file names. It returns the
        /// procedure's error text through outError and returns true when the call completed without
        /// an exception.
        /// </summary>
        public bool UpdateDatabase(string dbName, string inFile, string outFile, ref string outError)
        {
            bool OK = false;
            outError = string.Empty;

            System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand();
            command.CommandTimeout = this.sqlTimeout;

            try
            {
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue,
                                                                  false, 0, 0, "", DataRowVersion.Current, null));
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@sqlServerName", this.GetSqlServerName()));
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@dbName", dbName));
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@inFile", inFile));
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@outFile", outFile));
                // The parameter starts with an empty string, because outError was cleared on
                // entry.
                command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@outError", outError));
                command.Parameters["@outError"].Direction = ParameterDirection.Output;
                // A size of -1 lets the output text be of unlimited length.
                command.Parameters["@outError"].Size = -1;

                command.CommandType = CommandType.StoredProcedure;
                command.CommandText = @"[spUpdateDatabase]";

                // ExecuteSqlCommand passes exceptions through to the catch below. With an empty
                // sConn it returns -1 without running anything, and OK still becomes true.
                ExecuteSqlCommand(ref command);

                OK = true;
            }
            catch (Exception objExc)
            {
                outError = "UpdateDatabase failed. " + objExc.Message;
            }
            finally
            {
                // The output value is read even after a failure. A non-null value replaces the
                // catch message, and the fixed failure message below then replaces both.
                object valor = command.Parameters["@outError"].Value;
                if (!Convert.IsDBNull(valor))
                    outError = Convert.ToString(valor);

                if (!OK)
                    outError = "UpdateDatabase failed: the update script " + inFile + " was not properly executed.";

                if (command != null)
                    command.Dispose();
            }

            return OK;
        }



        /// <summary>
        /// Returns the given column from the newest row of the table, sorted by its dateversion
        /// column. Names may have several parts, such as dbo.Versions.
        /// </summary>
        public string GetDbVersion(string table, string column)
        {
            return GetScalar("select top 1 " + SqlMultiPartIdentifier(column) + " from " + SqlMultiPartIdentifier(table) + " order by dateversion desc");
        }

        /// <summary>
        /// Same as above, but sorts descending by the named column instead of dateversion.
        /// </summary>
        public string GetDbVersion(string table, string column, string columnSortBy)
        {
            return GetScalar("select top 1 " + SqlMultiPartIdentifier(column) + " from " + SqlMultiPartIdentifier(table) + " order by " + SqlMultiPartIdentifier(columnSortBy) + " desc");
        }



        /// <summary>
        /// Writes a separator line, the procedure name, the calling method name and one line per
        /// parameter to the debug file. It does nothing for a null command.
        /// </summary>
        void TraceSqlCommand(string spName, System.Data.SqlClient.SqlCommand command, string methodName)
        {
            String traceMessage = string.Empty;

            if (command != null)
            {
                EVVETIATools.WriteToDebugFile("////////////////////////////////////////////////////////////////////////////////////////////////////////////////");
                EVVETIATools.WriteToDebugFile("spName: " + spName);
                EVVETIATools.WriteToDebugFile("SqlCommand params as processed by " + methodName);

                foreach (SqlParameter p in command.Parameters)
                {
                    traceMessage = string.Empty;
                    // The SqlParameter ToString gives the parameter name, and Convert.ToString
                    // gives an empty string for a null value.
                    traceMessage = "param " + p.ToString() + ", value = " + Convert.ToString(p.Value);

                    EVVETIATools.WriteToDebugFile(traceMessage);
                }
            }
        }

    } // end class CSqlDbUtilities
} // end namespace
