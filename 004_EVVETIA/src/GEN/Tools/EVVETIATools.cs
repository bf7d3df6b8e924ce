using System;
using System.Collections;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.Net.NetworkInformation;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using System.Data;

namespace EVVETIA.GEN.Tools
{
	/// <summary>
	/// Summary description for EVVETIATools.
	/// </summary>
	public class EVVETIATools
	{
		// Enumerator for SQL server type
		[Serializable]
		public enum SQLServerType {SQLServer2000, SQLServer2005, none}

		[Serializable]
		public enum eClientType
		{
			WindowsClient	= 0,
			MUClient		= 1,	
			WebClient		= 2,	
			MonitoringClient = 3,
			PMSClient = 4,
			EncoderClient,
			none
		}
		[Serializable]
		public enum eObjectType
		{
			PMSObject		= 0,
			EncoderObject	= 1,	
			WebClientObject = 2,	
			WinClientObject = 3,
			none
		}
		[Serializable]
		public enum eObjStatus
		{
			Ready			= 0,
			LoggedIn		= 1,
			LoggedOut		= 2,
			ProcReq			= 3,
			TimedOut		= 4,
			Reseting		= 5,
			Faulty			= 6,
			Busy			= 7,
			none			= 8,
			Starting		= 9,
			ProcReqRemoveCard = 10,
			ProcReqCardReadEncStarted = 11
		}
		[Serializable]
		public enum eClientStatus
		{
			LoggedIn		= 0,
			LoggedOut		= 1,
			WaitingServiceResponse = 2,
			NotAvailable = 3,
			none = 4
		}
		[Serializable]
		public enum eMonRetCodes
		{
			Success = 0,
			Failed = 1,
			Registered = 2, 
			NotRegistered = 3,
			Denied = 4,
			ResourceIsProcessingRequest = 5, 
			NotReady = 6,
			NoRequestMade = 7,
			EncoderNotRegistered = 8,
			ClientNotRegistered = 9,
			TransNotRegistered = 10,
			AdminNotRegistered = 11,	
			PMSNotRegistered = 12,
 			none = 13,
			SessionTicketExpired = 14,
			DeniedMaxLogins,
		}
		[Serializable]
		public enum eSymelorProductLine {None, Atlas, Saflok, Eplex, Oracode, MultiHousing, eDATA} 
		[Serializable]
		public enum eWinAppType
		{
			SystemSettings		= 0,
			MonitoringManager	= 1,
			AccessOrganizer		= 2,
			UserPasswords		= 3,
			HotelConfigurator	= 4,
			none				= 5,
			DBManagement		= 6,
			NetworkHardwareSetup = 7,
			WinSuite			 = 18,
		}
		[Serializable]
		public enum eTransStatus
		{
			TransCreated		= 2,
			TransPending		= 1,
			TransCompletedSuccess = 0,
			TransCompletedError	  = 3,
			TransCanceled		  = 4,
			TransAccessDenied	  = 5,
			none				  = 6,
			TransPendingRemoveCard = 7,
			TransPendingCardReadEncStarted = 8,
			TransCompletedError_InvalidCardType_Mini = 9,
			TransCompletedError_InvalidCardType_1K = 10,
			TransCompletedError_InvalidCardTypeClassicSecurity = 11,
			TransCompletedError_InvalidCardTypeHighSecurity = 12,
			TransTimeout = 13
		}
		[Serializable]
		public enum eRFIDEncodingTypes
		{
			None	=0,
			Legacy	=1,
			Type1	=2,
			Type2	=3
		}

		private static bool bWriteDebugInfo = false;
		private static Mutex mutexLogObj = new Mutex();
		#region Constructors & Destructors
		/// <summary>
		///	EVVETIATools constructor to initialize the bWriteDebugInfo para
		/// </summary>
		public EVVETIATools()
		{
			try
			{
				bWriteDebugInfo = ((ConfigurationManager.AppSettings["WriteDebugInfoFile"] != null) && (ConfigurationManager.AppSettings["WriteDebugInfoFile"] == "1"));
			}
			catch
			{
				bWriteDebugInfo = false;
			}
		}
		#endregion 
		#region Methods
		/// <summary>
		///	Remove Domain name from computer name
		/// </summary>
		/// <param name="val"></param>
		/// <returns>Computer name without domain</returns>
		public string GetComputerName(string val)
		{
			string ComputerName = string.Empty;

			try
			{
				ComputerName = val;
				if (ComputerName.Contains("\\"))
				{
					char[] separators = "\\".ToCharArray(); 
					ComputerName = val.Remove(val.IndexOfAny(separators, 0));
				}

				if ((ComputerName.ToUpper() == "127.0.0.1") ||
					(ComputerName.ToUpper() == "local".ToUpper()) ||
					(ComputerName.ToUpper() == "(local)".ToUpper()) ||
					(ComputerName.ToUpper() == "."))
				{
					ComputerName = SystemInformation.ComputerName.ToUpper();
				}
				else if (ComputerName.Contains("."))
				{
					IPHostEntry hostInfo = Dns.GetHostEntry(ComputerName);
					char[] Separators = ".".ToCharArray(); 
					string hostName = hostInfo.HostName;
					string[] subhosts = null; 
					for(int i=1; i<=10; i++) 
					{ 
						subhosts = hostName.Split(Separators, i); 
					} 
					ComputerName = subhosts[0].ToUpper();//set hostname without domain
				}
			}
			catch (Exception ex)
			{															
				throw ex;
			}

			return ComputerName;
		}
		/// <summary>
		///	Remove Domain name and instance name from SQL server name
		/// </summary>
		/// <param name="val"></param>
		/// <returns>SQL Server name without domain</returns>
		public string GetSqlServerName(string val)
		{			
			string strSqlServerName = string.Empty;
			string strTemp = string.Empty;

			try
			{
				strSqlServerName = val;
				strTemp = "127.0.0.1";
				if (val.Contains(strTemp))
				{
					strSqlServerName = val.Replace(strTemp, SystemInformation.ComputerName.ToUpper());
				}
				strTemp = "local";
				if (val.Contains(strTemp))
				{
					strSqlServerName = val.Replace(strTemp, SystemInformation.ComputerName.ToUpper());
				}
				strTemp = "(local)";
				if (val.Contains(strTemp))
				{
					strSqlServerName = val.Replace(strTemp, SystemInformation.ComputerName.ToUpper());
				}
				strTemp = ".";
				if ((val == strTemp) || val.StartsWith(strTemp + "\\"))
				{
					strSqlServerName = val.Replace(strTemp, SystemInformation.ComputerName.ToUpper());
				}
			}
			catch(Exception ex)
			{															
				throw ex;
			}
            
			return (strSqlServerName);
		}
		/// <summary>
		///	Verify Network Connection 
		///	</summary>
		///	<param name="val" type="string">
		///		<para>
		///		HostAddress.
		///		</para>
		///	</param>
		///	<returns>
		///		Connection Status
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool VerifyNetworkConnection(string val)

		{
			bool bNetworkStatus = false;

			try
			{
				//not sure if it can acually be 127.0.0.1, just added in case
				//under certain network setup the rest of the method does not
				//handled it as expected.
				if ((val.ToUpper() == "127.0.0.1") ||
					(val.ToUpper() == "local".ToUpper()) ||
					(val.ToUpper() == "(local)".ToUpper()) ||
					(val.ToUpper() == "."))
					return true;
					
				Ping ping = new Ping();
				if (ping.Send(val).Status == IPStatus.Success)
				{
					bNetworkStatus = true;
				}
			}
			catch(Exception ex)
			{															
				throw new ConfigFileException("Verify that ACSNetEplex.exe.config -- RemoteHostUri\n contains the E-Plex Server IP Address and port number\n" + ex.ToString());
			}
			return bNetworkStatus;
		}//end VerifyNetworkConnection
		/// <summary>
		///	Verify if SQL Service is running
		///	</summary>
		///	<param name="SqlServerName" type="string">
		///		<para>
		///		SqlServerName
		///		</para>
		///	</param>
		///	<param name="SqlServerType" type="SQLServerType">
		///		<para>
		///		SqlServerType
		///		</para>
		///	</param>
		///	<returns>
		///		Connection Status
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool IsSqlServerRunning(string SqlServerName, SQLServerType SqlServerType)
		{
			bool bDBStatus = false;
			string sqlServerType=string.Empty;

			try
			{
				switch (SqlServerType)
				{
					case SQLServerType.SQLServer2000:
						sqlServerType = "sqlservr";
						break;
					case SQLServerType.SQLServer2005:
						sqlServerType = "sqlservr";
						break;
				}
				//sqlservr - SQl server or MSDE
				Process[] processlist = Process.GetProcessesByName(sqlServerType, SqlServerName);
                if (processlist.Length >= 1)
				{
					bDBStatus = true;
				}
			}
			catch(Exception)
			{															
			}
			return (bDBStatus);
		}
			/// <summary>
		///	Verify if SQL Agent is running
		///	</summary>
		///	<param name="SqlServerName" type="string">
		///		<para>
		///		SqlServerName
		///		</para>
		///	</param>
		///	<param name="SqlServerType" type="SQLServerType">
		///		<para>
		///		SqlServerType
		///		</para>
		///	</param>
		///	<returns>
		///		Connection Status
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool IsSqlAgentRunning(string SqlServerName, SQLServerType SqlServerType)
		{
            bool bAgentStatus = false;
			string sqlServerType=string.Empty;

			try
			{
				switch (SqlServerType)
				{
					case SQLServerType.SQLServer2000:
						sqlServerType = "sqlagent";
						break;
					case SQLServerType.SQLServer2005:
						sqlServerType = "sqlagent90";
						break;
				}
				//sqlagent - SQl Agent or (MSDE)
				Process[] processlist = Process.GetProcessesByName(sqlServerType, SqlServerName);
                if (processlist.Length >= 1)
				{
					bAgentStatus = true;
				}
			}
			catch(Exception)
			{															
			}
			return (bAgentStatus);
		}
		/// <summary>
		///	Verify if Service is running
		///	</summary>
		///	<param name="serviceName" type="string">
		///		<para>
		///		serviceName
		///		</para>
		///	</param>
		///	<returns>
		///		Connection Status
		///	</returns>
		///	<remarks>

		///	</remarks>
		public bool IsServiceRunning(string serviceName)                 
		{           
			bool bServiceStatus = false;
			
			try
			{
                foreach (System.ServiceProcess.ServiceController s in System.ServiceProcess.ServiceController.GetServices("."))
                {
                    if (s.ServiceName == serviceName)
                    {
                        bServiceStatus = true;
                        break;
                    }
                }

				if (bServiceStatus)
				{
					System.ServiceProcess.ServiceController sc = new System.ServiceProcess.ServiceController();
					sc.ServiceName = serviceName;
					sc.Refresh();
					if (sc.Status.ToString() != "Running")
						bServiceStatus = false;
				}
			}
			catch
			{
				bServiceStatus = false;
			}

			return bServiceStatus;           
		}  
		///	<summary>
		///		This method will check if only one instance of the application 
		///		is already running the client workstation. We can lock the whole
		///		system if WorkStation client application is already running.
		///		1. Only one client SW should be allowed;
		/// </summary>
		///	<returns>
		///		bool (Success/Failed)
		///	</returns>
		///	<remarks>
		///		Using System.Diagnostics.Process Class having
		///		GetProcessesByName to extract the application name and
		///		make it sure if the process is belonging to the same application.
		///	</remarks>
		public bool OnlyOneInstance()
		{
			bool bOnlyInstanceRunning = true;

			//Check how many total instances of this application are running on the current machine
			if ((Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)).Length > 1)
			{
				//More than 1 copy of the Application exist :(
				bOnlyInstanceRunning = false;
			}

			return (bOnlyInstanceRunning);
		}

		public string GetFileVersion()
		{
			System.Diagnostics.FileVersionInfo fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
			return fileVersionInfo.FileVersion;
		}

		public string GetProductVersion()
		{
			System.Diagnostics.FileVersionInfo fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
			return fileVersionInfo.ProductVersion;
		}

		public string GetTopVersion()
		{
			System.Diagnostics.FileVersionInfo fileVersionInfo = null;
			fileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
			return fileVersionInfo.ProductMajorPart.ToString() + "." + fileVersionInfo.ProductMinorPart.ToString();
		}
		///	<summary>
		///		This objective of this method is to load sql class parameters.
		///	</summary>
		///	<param name="sqlCmd">
		///		Sql command (type = string)
		///	</param>
		///	<returns>
		///		An SQL parameters array
		///	</returns>
		public SqlParameter[] LoadSqlParameters(SqlCommand sqlCmd)
		{
			int paramCount = sqlCmd.Parameters.Count;

			SqlParameter[] sqlParameters = new SqlParameter[paramCount];
						
			for (int i = 0; i < paramCount; i++)
			{
				sqlParameters[i] = sqlCmd.Parameters[i];
			}
						
			return sqlParameters;
		}

		///	<summary>
		///		This objective of this method is to check the existence of a value in the
		///		in the table.
		///	</summary>
		///	<param name="val">
		///		string value
		///	</param>
		///	<param name="dt">
		///		DataTable
		///	</param>
		///	<param name="col">
		///		column a string
		///	</param>
		///	<returns>
		///		a boolean value
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool ValidateText( string val, DataTable dt, string col)
		{
			bool bValLoaded = false;
			
			for (int i=0 ;i<dt.Rows.Count;i++)
			{
				if (val == dt.Rows[i][col].ToString()) 
				{
					bValLoaded = true;
					break;
				}
			}
			return bValLoaded;
		}
		public bool ValidateText( string val, ArrayList arrayVal)
		{
			bool bValLoaded = false;
			
			for (int i=0 ;i<arrayVal.Count;i++)
			{
				if (val == arrayVal[i].ToString()) 
				{
					bValLoaded = true;
					break;
				}
			}
			return bValLoaded;
		}
		/// <summary>
		///	Replace the chars to facilitate storing values in the Password N-Tier components
		///	These chars must be equal to the ones in acsdal.cs
		///	</summary>
		///	<param name="strToFormat" type="string">
		///		<para>
		///		string to format.
		///		</para>
		///	</param>
		///	<returns>
		///	</returns>
		///	<remarks>
		///	</remarks>
		public string FormatStringForSQL(string strToFormat)
		{
			//replace ' with '' sql to handle Can't'
			return (strToFormat.Replace("'", "''"));
		}
		/// <summary>
		///	Write AppSettings in ConfigFile
		///	</summary>
		///	<param name="configFile" type="string">
		///		<para>
		///		ConfigFile.
		///		</para>
		///	</param>
		///	<param name="key" type="string">
		///		<para>
		///		Key.
		///		</para>
		///	</param>
		///	<param name="value" type="string">
		///		<para>
		///		value.
		///		</para>
		///	</param>
		///	<returns>
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool WriteAppSettingsInConfigFile(string configFile, string key, string value)
		{
			//if config file doest not have it then add it otherwise
			//edit existing key
			XmlDocument xdoc = new XmlDocument();
			bool bSuccess = false;

			try
			{
				string sPath = AppDomain.CurrentDomain.BaseDirectory + configFile;
				xdoc.Load(sPath);
				XmlNode node = xdoc.SelectSingleNode("//appSettings");
				XmlElement el = (XmlElement)node.SelectSingleNode(string.Format("//add[@key='{0}']", key));

				if (el != null) 
				{
					el.SetAttribute("value", value);
				}
				else 
				{
					el = xdoc.CreateElement("add");
					el.SetAttribute("key", key);
					el.SetAttribute("value", value);
					node.AppendChild(el);
				}

				xdoc.Save(sPath);
				bSuccess = true;
			}
			catch
			{
			}
			return bSuccess;
		}
		/// <summary>
		/// Delete Key in AppSettings in ConfigFile.
		/// </summary>
		/// <param name="configFile"> ConfigFile</param>
		/// <param name="key"> Key to delete.</param>
		/// <returns></returns>
		public bool DeleteAppSettingsInConfigFile(string configFile, string key)
		{
			XmlDocument xdoc = new XmlDocument();
			bool bSuccess = false;

			try
			{
				//might consider using ConfigurationSettings["keyname"]
				//but it takes into consideration all config files including
				//in adndate the this application .config file
				string sPath = AppDomain.CurrentDomain.BaseDirectory + configFile;
				xdoc.Load(sPath);
				XmlNode node = xdoc.SelectSingleNode("//appSettings");
				XmlElement el = (XmlElement)node.SelectSingleNode(string.Format("//add[@key='{0}']", key));

				if (el != null) 
				{
					node.RemoveChild(el);
				}

				xdoc.Save(sPath);
				bSuccess = true;
			}
			catch
			{
			}
			return bSuccess;
		}
		/// <summary>
		/// Get Key-Value From ConfigFile
		/// </summary>
		/// <param name="configFile"></param>
		/// <param name="key"></param>
		/// <returns></returns>
		public string GetKeyValueFromConfigFile(string configFile, string key)
		{
			string result = string.Empty;

			try
			{
				if (string.IsNullOrEmpty(key))
				{
					return result;
				}
				configFile = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, configFile);
				ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
				fileMap.ExeConfigFilename = configFile;
				KeyValueConfigurationElement setting = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None).AppSettings.Settings[key];
				if (setting != null) result = setting.Value;
			}
			catch
			{
				result = string.Empty;
			}
			return result;
		}

		///<summary>
		///		This method is to verify if the Key exists in the AppSetting.
		///	</summary>
		///	<param name="strKey">
		///		string.
		///	</param>
		///	<returns>
		///		a boolean value
		///	</returns>
		///	<remarks>
		///	</remarks>
		public bool IsAppSettingsKeyExists(string strKey)
		{
			return(!string.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings[strKey]));
		}
		#endregion

		#region Public Static Methods
		///<summary>
		///		This method is to test if a string is empty or null
		///	</summary>
		///	<param name="stringToCheck">
		///		string.
		///	</param>
		///	<returns>
		///		a boolean value
		///	</returns>
		///	<remarks>
		///	</remarks>
		public static bool IsStringNullOrEmpty(string stringToCheck)
		{
			bool bIsNull = true;

			if (stringToCheck != null)
			{
				if (stringToCheck.Length > 0)
				{
					bIsNull = false;
				}
			}
			return bIsNull;
		}

		/// <summary>
		/// method to get the last door for a floor when provided with info
		/// about the start of door numbering, increment, and number of doors.
		/// </summary>
		/// <param name="start">beginning door</param>
		/// <param name="inc">door numbering incrementing</param>
		/// <param name="nbDoors">nb of doors per floor</param>
		/// <returns>the last door number for a floor given the above</returns>
		public static int GetEndOfRange(int start, int inc, int nbDoors)
		{
			return (start + (nbDoors - 1) * inc);
		}

		///<summary>
		///		This method is to test if a string is ok as a file name
		///	</summary>
		///	<param name="fileName">
		///		filename to test.
		///	</param>
		///	<returns>
		///		a cleared filename.
		///	</returns>
		///	<remarks>
		///	</remarks>
		public static string ClearStringForFileSystem(string fileName)
		{
			if (fileName.IndexOf("\\") != -1)
			{
				fileName = fileName.Replace("\\", "");
			}
			if (fileName.IndexOf("/") != -1)
			{
				fileName = fileName.Replace("/", "");
			}
			if (fileName.IndexOf(":") != -1)
			{
				fileName = fileName.Replace(":", "");
			}
			if (fileName.IndexOf("*") != -1)
			{
				fileName = fileName.Replace("*", "");
			}
			if (fileName.IndexOf("?") != -1)
			{
				fileName = fileName.Replace("?", "");
			}
			if (fileName.IndexOf("\"") != -1)
			{
				fileName = fileName.Replace("\"", "");
			}
			if (fileName.IndexOf("<") != -1)
			{
				fileName = fileName.Replace("<", "");
			}
			if (fileName.IndexOf(">") != -1)
			{
				fileName = fileName.Replace(">", "");
			}
			if (fileName.IndexOf("|") != -1)
			{
				fileName = fileName.Replace("|", "");
			}

			return fileName;
		}

		
		///	<summary>
		///		This method is to get the max in a table column
		///	</summary>
		///	<param name="columnName">
		///		hte column to search for max.
		///	</param>
		///	<param name="currentTable">
		///		the current datatable.
		///	</param>
		///	<returns>
		///		a maxValue as an integer.
		///	</returns>
		///	<remarks>
		///     not all column in all table are integer, if conversion error occur,
		///     we exit with the max we have registered so far, if nothing, then 0 
		///	</remarks>
		public static int GetMaxFromTableColumn(DataTable currentTable, string columnName)
		{
			int maxValue = 0;
			if (currentTable != null)
			{
				if (!IsStringNullOrEmpty(columnName))
				{
					int iCurrent;
					foreach (DataRow dr in currentTable.Rows)
					{
						try
						{
							iCurrent = Convert.ToInt32(dr[columnName]);
							if (iCurrent > maxValue)
							{
								maxValue = iCurrent;
							}
						}
						catch
						{
							//ignore, nothing to do, column is no integer
							break;
						}
					}
				}
			}
			return maxValue;
		}

		public static void WriteTrace(string sIN)
		{
		}
		/// <summary>
		/// Thread safe write to text debug file.
		/// </summary>
		/// <param name="sMessage">String data to write to text file.</param>
		public static void WriteToDebugFile(string sMessage)
		{
			if (bWriteDebugInfo)
			{
				mutexLogObj.WaitOne();//blocking call
				try
				{
					CLogTextFile LogText = null;
					LogText = new CLogTextFile();
					OperatingSystem os = Environment.OSVersion;
					Version vs = os.Version;
					if (os.Platform == PlatformID.Win32NT)
					{
						switch (vs.Major)
						{
							case 3:
							case 4:
							case 5:
								LogText.FileDirectory = AppDomain.CurrentDomain.BaseDirectory;
								break;
							case 6:
								LogText.FileDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
								break;
						}
					}
					LogText.FileName = "DebugInfo.txt";
					LogText.AccessMode = CLogTextFile.eOpenMode.Write;
					LogText.Open();

					string sDateTimeFormat;
					sDateTimeFormat = "d-M-yyyy h:mm:s.fff";
					LogText.WriteLine("Current Date/Time: " + DateTime.Now.ToString(sDateTimeFormat));
					LogText.WriteLine(sMessage + "\r\n");
					LogText.Close();
				}
				catch (UnauthorizedAccessException)
				{
				}
				catch (Exception ex)
				{
					throw new Exception("WriteToDebugFile Exception: ", ex);
				}
				finally
				{
					mutexLogObj.ReleaseMutex();
				}
			}
		}

		public static void GetLogFileDirByOSVersion(ref string directory)
		{
			OperatingSystem os = Environment.OSVersion;
			Version vs = os.Version;
			if (os.Platform == PlatformID.Win32NT)
			{
				switch (vs.Major)
				{
					case 3:
					case 4:
					case 5:
						directory = AppDomain.CurrentDomain.BaseDirectory;
						break;
					case 6:
						directory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
						break;
				}
			}
		}

		public static Size GetTextSize(Graphics graphics, string text, Font font, Size size) // mm
		{

			try
			{
				StringFormat format = new StringFormat();
				SizeF sizef = graphics.MeasureString(text, font, size.Width, format);
				return new Size((int)sizef.Width, (int)sizef.Height);
			}
			catch
			{
				return new Size(0, 0); ;
			}
		}

		///<summary>
		///		This method is to find if one of the arraList element is null
		///     if you keep the index of the value provided in an int, if any
		///	</summary>
		///	<param name="inParams">
		///		the array.
		///	</param>
		///	<param name="idxFound">
		///		return the index of the item was found.
		///	</param>
		///	<returns>
		///		false if all params are not null, true if one is null.
		///	</returns>
		///	<remarks>
		///	</remarks>
		public static bool Verify4NullParams(ArrayList inParams, ref int idxFound)
		{
			int idx=0;
			bool bFound=false;

			while ((idx<inParams.Count) && (!bFound))
			{
				if (inParams[idx]==null)
				{
					bFound=true;
					idxFound=idx;
				}
				else
				{
					idx++;
				}
			}
			return bFound;
		}

		public static string MakeFullName(string lastName, string firstName)
		{
			string sFullName = string.Empty;

			sFullName = lastName + ", " + firstName;
		
			return sFullName;
		}

		public static string MakeFullName(string lastName, string midName, string firstName)
		{
			string sFullName = string.Empty;

			sFullName = lastName;
			sFullName = sFullName + ", " + firstName;
			if (midName != string.Empty)
				sFullName = sFullName + " " + midName;

			return sFullName;
		}
		
		public static bool IsNumeric(string s)
		{
			if (string.IsNullOrEmpty(s))
				return false;

			int i = 0;

			for (; i < s.Length && Char.IsDigit(s, i); i++) ;

			if (i == s.Length)
			{
				return true;
			}
		
			return false;
		}

		public static string IsStringDBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return obj.ToString();
			}
			else
			{
				return String.Empty;
			}
		}//end IsStringDBNull

		public static int IsIntDBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return Convert.ToInt32(obj); 
			}
			else
			{
				return 0;
			}
		}//end IsIntDBNull

		public static UInt32 IsUInt16DBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return Convert.ToUInt16(obj); 
			}
			else
			{
				return 0;
			}
		}//end IsUIntDBNull

		public static UInt32 IsUInt32DBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return Convert.ToUInt32(obj); 
			}
			else
			{
				return 0;
			}
		}//end IsUIntDBNull

		public static bool IsBitDBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return Convert.ToBoolean(obj); 
			}
			else
			{
				return false;
			}
		}//end IsBitDBNull

		public static DateTime IsDateTimeDBNull(object obj)
		{
			if (obj != DBNull.Value)
			{
				return Convert.ToDateTime(obj); 
			}
			else
			{
				return new DateTime(2000,1,1,0,0,0);
			}
		}//end IsDateTimeDBNull

		/// <summary>
		/// Validation of data table
		/// </summary>
		/// <param name="inSet"></param>
		/// <returns></returns>
		public static bool ValidateDataTable(DataTable inSet)
		{
			bool bStatus = false;
			if (inSet != null)
			{
				if (inSet.Rows.Count > 0 )
				{
					bStatus = true;
				}
			}
			return bStatus;
		}

		public static bool ValidateDataSet(DataSet inSet)
		{
			bool bStatus = false;
			if (inSet != null)
			{
				if (inSet.Tables.Count>0)
				{
					if (inSet.Tables[0].Rows.Count>0)
					{
						bStatus=true;
					}
				}
			}
			return bStatus;
		}

		public static bool ValidateDataSetOnly(DataSet inSet)
		{
			bool bStatus = false;
			if (inSet != null)
			{
				if (inSet.Tables.Count>0)
				{
					bStatus=true;
				}
			}
			return bStatus;
		}

		public static bool ValidateComplexDataSet(DataSet inSet)
		{
			bool bStatus = false;
			bool bHasNoRows = false;
			int idx = 0;
			if (inSet != null)
			{
				if (inSet.Tables.Count > 0)
				{
					//every table must have at least one row.
					do
					{
						if (inSet.Tables[idx].Rows.Count <= 0)
						{
							bHasNoRows = true;
						}
						idx++;
					} while ((idx < inSet.Tables.Count) && (!bHasNoRows));
					bStatus = (bHasNoRows == true) ? false : true;
				}
			}
			return bStatus;
		}
		#endregion
	}
}
