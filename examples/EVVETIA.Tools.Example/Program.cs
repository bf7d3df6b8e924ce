/*
 * Calls each EVVETIA.GEN.Tools helper once and prints what it returns. The helpers cover name and
 * service checks, versions, the running program's own config file, SQL helpers, a DataTable
 * maximum, the debug file, OS information, WSE settings and the encrypt-mode string mapping. The
 * config steps form one round trip: read a key, write LastRun, read it back through
 * ConfigurationManager, delete it and check that it is gone.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using EVVETIA.GEN.Tools;

namespace EVVETIA.Tools.Example
{
	/// <summary>
	/// Runs the EVVETIA.GEN.Tools utilities once each and prints what they return.
	/// </summary>
	class Program
	{
		static void Main()
		{
			EVVETIATools tools = new EVVETIATools();
			Console.WriteLine("Computer name of (local)\\SQLEXPRESS: " + tools.GetComputerName("(local)\\SQLEXPRESS"));
			Console.WriteLine("SQL server name of .\\SQLEXPRESS: " + tools.GetSqlServerName(".\\SQLEXPRESS"));

			Console.WriteLine("Network connection to 127.0.0.1: " + tools.VerifyNetworkConnection("127.0.0.1"));
			Console.WriteLine("SQL Server running here: " + tools.IsSqlServerRunning(Environment.MachineName, EVVETIATools.SQLServerType.SQLServer2005));
			Console.WriteLine("Service MSSQLSERVER running: " + tools.IsServiceRunning("MSSQLSERVER"));
			Console.WriteLine("Only one instance: " + tools.OnlyOneInstance());

			Console.WriteLine("File version: " + tools.GetFileVersion() + ", product version: " + tools.GetProductVersion() + ", top version: " + tools.GetTopVersion());

			// Only the file name of this program's configuration file is passed, not its full
			// path.
			string configFile = Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
			Console.WriteLine("WSEOutboundSecurityExpiry in " + configFile + ": " + tools.GetKeyValueFromConfigFile(configFile, "WSEOutboundSecurityExpiry"));
			tools.WriteAppSettingsInConfigFile(configFile, "LastRun", DateTime.Now.ToString("s"));
			// The value is read back through a newly opened exe Configuration, and .Value throws
			// if the written key is not found there.
			Console.WriteLine("LastRun written: " + ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings["LastRun"].Value);
			tools.DeleteAppSettingsInConfigFile(configFile, "LastRun");
			Console.WriteLine("LastRun after delete: " + (ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings["LastRun"] == null ? "gone" : "still there"));

			SqlCommand command = new SqlCommand("SELECT * FROM Person WHERE LastName = @LastName");
			// The apostrophe in O'Neil exercises quote handling in both the parameter copy and
			// FormatStringForSQL.
			command.Parameters.AddWithValue("@LastName", "O'Neil");
			Console.WriteLine("SQL parameters: " + tools.LoadSqlParameters(command)[0].ParameterName + ", text for SQL: " + tools.FormatStringForSQL("O'Neil"));
			DataTable people = new DataTable();
			people.Columns.Add("ID", typeof(int));
			people.Rows.Add(7);
			people.Rows.Add(12);
			Console.WriteLine("Max ID: " + EVVETIATools.GetMaxFromTableColumn(people, "ID") + ", full name: " + EVVETIATools.MakeFullName("O'Neil", "Ann"));

			EVVETIATools.WriteToDebugFile("Example run");
			// File.ReadAllText throws if DebugInfo.txt is not in the base directory; only the
			// file's trimmed length is shown.
			Console.WriteLine("Debug file: " + File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DebugInfo.txt")).Trim().Length + " characters in DebugInfo.txt");

			string osInfo = new WinOSUtils().getOSInfo();
			// An empty result from getOSInfo is shown as not Windows, followed by
			// Environment.OSVersion.
			Console.WriteLine("OS: " + (osInfo == string.Empty ? "(not Windows) " + Environment.OSVersion : osInfo));

			CWSEHeaderInfoUtil wse = new CWSEHeaderInfoUtil();
			Console.WriteLine("WSE settings loaded: " + wse.LoadFromConfigFile() + ", from " + wse.WSEOutboundFrom + ", expiry " + wse.WSEOutboundSecurityExpiry);

			Console.WriteLine("Encrypt mode TRIPLEDES: " + eEncryptMode.TRIPLEDES.ToStringValue() + ", \"DES\" is " + eEncryptMode.None.FromStringValue(typeof(eEncryptMode), "DES"));
		}
	}
}
