/*
 * Records audit transactions by running stored procedures through CSqlDbServices. Callers set
 * Operation, SiteID, OperatorID, TransactionStatus and MoreInfo on an instance and then call
 * AddTransaction. AddTransaction checks that the three ids are non-zero and then runs
 * spInsertTransaction. The public WriteTransaction overload takes every value as an argument,
 * skips that check, and runs spInsertWirelessTransaction with an extra request id. Failures are
 * logged through LogMessages and reported as a false return value rather than thrown.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using EVVETIA.GEN.Tools;
using System.Configuration;

namespace EVVETIA.GEN.Server.Tools
{
    public class CAuditManager
    {
        #region class variables, properties and constructors

        private CSqlDbServices m_SqlServices;
        private LogMessages m_EventLogger;        
        private string m_MoreInfo = string.Empty;
        private string sSQL = string.Empty;
        /// <summary>
        /// Default logger application name, replaced in the constructor when the hostAppName
        /// setting is non-empty.
        /// </summary>
        private string appName = "SYMELOR";

        private EVVETIATools m_tools;
        private uint m_Operation;
        private uint m_TransactionStatus;
        private uint m_SiteID;
        private uint m_OperatorID;
        
        public CAuditManager()
        {
            // Init runs before the services and logger are created because it only resets plain
            // fields.
            Init();

            m_SqlServices = new CSqlDbServices();
            m_tools = new EVVETIATools();

            AppSettingsReader settingsReader = new AppSettingsReader();
            string hostAppName = (string)settingsReader.GetValue("hostAppName", typeof(string));

            // A null or empty hostAppName setting leaves the default name in place, so the logger
            // always gets a non-empty name.
            if (hostAppName != null && hostAppName != string.Empty)
                appName = hostAppName;

            m_EventLogger = new LogMessages(appName);
        }

        public uint Operation
        {
            get { return m_Operation; }
            set { m_Operation = value; }
        }

        public uint TransactionStatus
        {
            get { return m_TransactionStatus; }
            set { m_TransactionStatus = value; }
        }

        public uint SiteID
        {
            get { return m_SiteID; }
            set { m_SiteID = value; }
        }

        public uint OperatorID
        {
            get { return m_OperatorID; }
            set { m_OperatorID = value; }
        }

        public string MoreInfo
        {
            get { return m_MoreInfo; }
            set { m_MoreInfo = value; }
        }

        public string SQL
        {
            get { return sSQL; }
            set { sSQL = value; }
        }

        public string ApplicationName
        {
            get { return appName; }
            set { appName = value; }
        }

        public CSqlDbServices SqlServices
        {
            get { return m_SqlServices; }
            set { m_SqlServices = value; }
        }

        public LogMessages LogEvent
        {
            get { return m_EventLogger; }
            set { m_EventLogger = value; }
        }

        public EVVETIATools EvvetiaTools
        {
            get { return m_tools; }
            set { m_tools = value; }
        }
        #endregion

        /// <summary>
        /// Clears the operation, operator, extra text and SQL fields so a reused instance starts a
        /// new transaction. SiteID and TransactionStatus are not reset, so they carry over to the
        /// next transaction.
        /// </summary>
        public void Init()
        {
            m_Operation = 0;
            m_OperatorID = 0;
            m_MoreInfo = string.Empty;
            sSQL = string.Empty;
        }

        /// <summary>
        /// Returns true only when validation passes and the stored procedure call ends without an
        /// exception. Any other outcome returns false after logging.
        /// </summary>
        public bool AddTransaction()
        {
            bool success = false;
            
            try
            {
                if (ValidateAttributes())
                {
                    success = WriteTransaction();
                }
            }
            catch (Exception ex)
            {
                m_EventLogger.LogError(ex);
            }
            return success;
        }

        private bool ValidateAttributes()
        {
            //Check operation, operator id and site id.
            bool success = true;

            // The ids are uint, so "<= 0" is the same as "== 0". For example, SiteID 0 with the
            // other ids at 5 gives false, and nothing is written.
            if (Operation <= 0 || SiteID <= 0 || OperatorID <= 0) 
                success = false;

            return success;
        }

        private bool WriteTransaction()
        {
            bool success = false;

            SqlCommand oCommand = new SqlCommand();

            try
            {
                oCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (byte)0, (byte)0, "", DataRowVersion.Current, null));
                // Convert.ToInt16 throws OverflowException for values above 32767. For example,
                // SiteID 40000 throws here, the catch logs it, and the method returns false.
                oCommand.Parameters.Add(new SqlParameter("@SiteID", Convert.ToInt16(SiteID)));
                oCommand.Parameters.Add(new SqlParameter("@OperatorID", Convert.ToInt16(OperatorID)));
                oCommand.Parameters.Add(new SqlParameter("@OperationID", Convert.ToInt16(Operation)));
                oCommand.Parameters.Add(new SqlParameter("@TransactionStatusID", Convert.ToInt16(TransactionStatus)));                
                oCommand.Parameters.Add(new SqlParameter("@MoreInfo", MoreInfo));

                // The SqlCommand only serves as a parameter container. Its collection is copied
                // into the array that ExecuteStoredProc accepts, and the command itself is never
                // executed.
                int iParamCount = oCommand.Parameters.Count;

                SqlParameter[] oParams = new SqlParameter[iParamCount];
                for (int i = 0; i < iParamCount; i++)
                {
                    oParams[i] = oCommand.Parameters[i];
                }

                // success is set only after this call returns, so an exception from the procedure
                // leaves it false.
                m_SqlServices.ExecuteStoredProc("[spInsertTransaction]", oParams);

                success = true;
            }
            catch (Exception ex)
            {  
                m_EventLogger.LogError(ex);
            }
            finally
            {
                if (oCommand != null)
                {
                    oCommand.Dispose();
                }
            }

            return success;
        }

        public bool WriteTransaction(int lSiteID, uint lOperatorID, int lOperation, 
            int lTransactionStatus, Int64 lTransactionRequestID, string lMoreInfo)
        {
            bool success = false;
            SqlCommand oCommand = new SqlCommand();

            try
            {
                oCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", 
                    SqlDbType.Int, 4, ParameterDirection.ReturnValue, 
                    false, (byte)0, (byte)0, "", DataRowVersion.Current, null));

                oCommand.Parameters.Add(new SqlParameter("@SiteID", Convert.ToInt16(lSiteID)));
                oCommand.Parameters.Add(new SqlParameter("@OperatorID", Convert.ToInt16(lOperatorID)));
                oCommand.Parameters.Add(new SqlParameter("@OperationID", Convert.ToInt16(lOperation)));
                oCommand.Parameters.Add(new SqlParameter("@TransactionStatusID", Convert.ToInt16(lTransactionStatus)));
                oCommand.Parameters.Add(new SqlParameter("@TransactionRequestID", Convert.ToInt64(lTransactionRequestID)));
                oCommand.Parameters.Add(new SqlParameter("@MoreInfo", lMoreInfo));

                int iParamCount = oCommand.Parameters.Count;

                SqlParameter[] oParams = new SqlParameter[iParamCount];
                for (int i = 0; i < iParamCount; i++)
                {
                    oParams[i] = oCommand.Parameters[i];
                }

                // The parameter names above must match this procedure's argument names, because
                // they are bound by name.
                m_SqlServices.ExecuteStoredProc("[spInsertWirelessTransaction]", oParams);

                success = true;
            }
            catch (Exception ex)
            {
                m_EventLogger.LogError(ex);
                // Logs the argument values next to the error so a failed call can be traced back
                // to its inputs.
                m_EventLogger.LogWarning("lOperatorID: " + lOperatorID.ToString() +
                    ", lOperation = " + lOperation.ToString() +
                    ", lTransactionStatus = " + lTransactionStatus.ToString() +
                    ", lTransactionRequestID = " + lTransactionRequestID.ToString() +
                    ", lMoreInfo = " + lMoreInfo);
            }
            finally
            {
                if (oCommand != null)
                {
                    oCommand.Dispose();
                }
            }

            return success;
        }

    }
}
