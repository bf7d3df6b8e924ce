/*
 * Exercises EVVETIATools and its neighbours WinOSUtils, CWSEHeaderInfoUtil and the enum
 * string-value extensions against the real machine and against files in the test's base directory.
 * Host-name tests compare results with the upper-cased computer name. Reachability tests use local
 * aliases and a name that can't resolve. Config-file tests write their own XML before calling the
 * write, read and delete methods, while other tests read the test assembly's own config file, so
 * the keys they expect must be present there.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using EVVETIA.GEN.Tools;
using Xunit;

namespace EVVETIA.GEN.Tools.Tests
{
	public class EVVETIAToolsTests
	{
		/// <summary>
		/// xUnit creates a new test class object for every test, so this instance carries no state
		/// from one test to the next.
		/// </summary>
		private readonly EVVETIATools tools = new EVVETIATools();

		// Server aliases become this computer's name; other names keep their own
		[Theory]
		[InlineData("(local)\\SQLEXPRESS", "{host}", "{host}\\SQLEXPRESS")]
		[InlineData(".\\SQLEXPRESS", "{host}", "{host}\\SQLEXPRESS")]
		[InlineData("127.0.0.1", "{host}", "{host}")]
		[InlineData("SRV01\\SQLEXPRESS", "SRV01", "SRV01\\SQLEXPRESS")]
		public void NamesNormalise(string name, string computerName, string sqlServerName)
		{
			// The expected values hold a "{host}" placeholder; upper-casing the host matches the
			// form both methods return.
			string host = SystemInformation.ComputerName.ToUpper();
			// GetComputerName drops the instance part, so ".\\SQLEXPRESS" gives just the host,
			// while GetSqlServerName keeps the instance suffix.
			Assert.Equal(computerName.Replace("{host}", host), tools.GetComputerName(name));
			Assert.Equal(sqlServerName.Replace("{host}", host), tools.GetSqlServerName(name));
		}

		[Fact]
		public void ReachabilityChecks()
		{
			// "(local)" resolves to this machine and returns true; an unknown service or an
			// unknown SQL Server host gives false rather than an exception.
			Assert.True(tools.VerifyNetworkConnection("(local)"));
			Assert.False(tools.IsServiceRunning("NoSuchService"));
			Assert.False(tools.IsSqlServerRunning("NoSuchHost", EVVETIATools.SQLServerType.SQLServer2005));
			// An unresolvable host is reported by throwing ConfigFileException, not by returning
			// false.
			Assert.Throws<ConfigFileException>(() => tools.VerifyNetworkConnection("no-such-host.invalid"));
		}

		// Two SQL Server instances on this host run two processes named sqlservr
		[Fact]
		public void SqlServerRunsWithSeveralInstances()
		{
			string server = Path.Combine(Path.GetTempPath(), "sqlservr");
			// Copying a sleep program under the name sqlservr yields processes the check can't
			// tell from SQL Server, so this needs a host with /bin/sleep. Both processes run for
			// 30 seconds, longer than the assertion takes.
			File.Copy("/bin/sleep", server, true);
			Process[] instances = { Process.Start(server, "30"), Process.Start(server, "30") };
			try
			{
				Assert.True(tools.IsSqlServerRunning(Environment.MachineName, EVVETIATools.SQLServerType.SQLServer2005));
			}
			finally
			{
				// Killing the processes in finally keeps them from outliving a failed assertion.
				Array.ForEach(instances, instance => instance.Kill());
			}
		}

		[Fact]
		public void VersionsComeFromTheExecutable()
		{
			// The product version must begin with the top version followed by a dot; for example,
			// top "5" fits product "5.2.1".
			Assert.StartsWith(tools.GetTopVersion() + ".", tools.GetProductVersion());
		}

		// A key is added once, then edited, then deleted
		[Fact]
		public void ConfigFileSettingsAreWrittenAndDeleted()
		{
			string configFile = "ConfigFileSettings.config";
			// The write and delete methods take a name relative to the base directory, while the
			// read below is given the full path.
			string path = AppDomain.CurrentDomain.BaseDirectory + configFile;
			File.WriteAllText(path, "<configuration><appSettings><add key=\"PurgeFrequency\" value=\"1\" /></appSettings></configuration>");

			// An existing key is changed in place and a new key is appended after it, so the order
			// read back is PurgeFrequency then BackupTime.
			Assert.True(tools.WriteAppSettingsInConfigFile(configFile, "PurgeFrequency", "3"));
			Assert.True(tools.WriteAppSettingsInConfigFile(configFile, "BackupTime", "02:00"));
			Assert.Equal(new[] { "PurgeFrequency=3", "BackupTime=02:00" }, ReadAppSettings(path));
			Assert.Equal("3", tools.GetKeyValueFromConfigFile(path, "PurgeFrequency"));

			// Deleting removes only the named key's element.
			Assert.True(tools.DeleteAppSettingsInConfigFile(configFile, "PurgeFrequency"));
			Assert.Equal(new[] { "BackupTime=02:00" }, ReadAppSettings(path));
		}

		/// <summary>
		/// Lists key=value for each add element in document order, so the assertions check order as
		/// well as content.
		/// </summary>
		private static string[] ReadAppSettings(string path)
		{
			XmlDocument document = new XmlDocument();
			document.Load(path);
			List<string> settings = new List<string>();
			foreach (XmlElement setting in document.SelectNodes("/configuration/appSettings/add"))
			{
				settings.Add(setting.GetAttribute("key") + "=" + setting.GetAttribute("value"));
			}
			return settings.ToArray();
		}

		[Theory]
		[InlineData("NoSuchFile.config", null)]
		[InlineData("NoAppSettings.config", "<configuration><connectionStrings /></configuration>")]
		public void ConfigFileEditingFailsWithoutAppSettings(string configFile, string content)
		{
			// A null content leaves the file absent, which covers the missing-file case; the other
			// case has a file without appSettings.
			if (content != null)
			{
				File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + configFile, content);
			}
			// In both cases the methods return false rather than throw.
			Assert.False(tools.WriteAppSettingsInConfigFile(configFile, "PurgeFrequency", "3"));
			Assert.False(tools.DeleteAppSettingsInConfigFile(configFile, "PurgeFrequency"));
		}

		[Theory]
		[InlineData("WSEOutboundSecurityExpiry", "10", true)]
		[InlineData("NoSuchKey", "", false)]
		[InlineData("", "", false)]
		public void ConfigFileValuesAreRead(string key, string value, bool exists)
		{
			// Reads the test assembly's own config. A missing key and an empty key both give an
			// empty string, and the existence check reports false for them.
			Assert.Equal(value, tools.GetKeyValueFromConfigFile("EVVETIA.GEN.Tools.Tests.dll.config", key));
			Assert.Equal(exists, tools.IsAppSettingsKeyExists(key));
		}

		[Fact]
		public void SqlHelpers()
		{
			SqlCommand command = new SqlCommand("spInsertTransaction");
			command.Parameters.AddWithValue("@SiteID", 1);
			command.Parameters.AddWithValue("@MoreInfo", "door");
			// The parameters come back in the order they were added.
			Assert.Equal(new[] { "@SiteID", "@MoreInfo" }, Array.ConvertAll(tools.LoadSqlParameters(command), parameter => parameter.ParameterName));
			// Each single quote is doubled, so the text can sit inside a quoted SQL literal.
			Assert.Equal("Can''t", tools.FormatStringForSQL("Can't"));
		}

		[Fact]
		public void DataHelpersStopAtTheFirstGap()
		{
			DataSet dataSet = new DataSet();
			DataTable table = dataSet.Tables.Add();
			table.Columns.Add("Value", typeof(string));
			table.Rows.Add("4");
			table.Rows.Add("x");
			table.Rows.Add("9");
			// The rows "4", "x", "9" give 4, not 9, because the scan stops at the non-numeric "x".
			Assert.Equal(4, EVVETIATools.GetMaxFromTableColumn(table, "Value"));
			Assert.True(EVVETIATools.ValidateComplexDataSet(dataSet));
			dataSet.Tables.Add();
			// Adding an empty second table makes the complex check fail, while ValidateDataSet
			// still accepts the set.
			Assert.False(EVVETIATools.ValidateComplexDataSet(dataSet));
			Assert.True(EVVETIATools.ValidateDataSet(dataSet));
			// DBNull becomes the fixed fallback DateTime, and a non-null int passes through
			// unchanged.
			Assert.Equal(new DateTime(2000, 1, 1), EVVETIATools.IsDateTimeDBNull(DBNull.Value));
			Assert.Equal(40000, EVVETIATools.IsIntDBNull(40000));
			// The arguments are last, middle, first. The result is "last, first middle", and an
			// empty middle name leaves no trailing space.
			Assert.Equal("Doe, John A.", EVVETIATools.MakeFullName("Doe", "A.", "John"));
			Assert.Equal("Doe, John", EVVETIATools.MakeFullName("Doe", string.Empty, "John"));
		}

		// WriteDebugInfoFile=1 in the config turns the log on
		[Fact]
		public void DebugLogIsAppended()
		{
			string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DebugInfo.txt");
			// Deleting the file first means it holds only this test's writes, and each call
			// appends to it.
			File.Delete(path);
			EVVETIATools.WriteToDebugFile("first");
			EVVETIATools.WriteToDebugFile("second");
			string[] lines = File.ReadAllLines(path);
			// Timestamp header lines and blank lines are filtered out, so only the messages are
			// compared, in call order.
			Assert.Equal(new[] { "first", "second" }, Array.FindAll(lines, line => line.Length > 0 && !line.StartsWith("Current Date/Time: ")));
		}

		[Fact]
		public void OSInfoNamesWindowsOnly()
		{
			WinOSUtils osUtils = new WinOSUtils();
			// The "Windows " prefix must appear exactly when the platform is Win32NT, so the test
			// holds on any OS.
			Assert.Equal(Environment.OSVersion.Platform == PlatformID.Win32NT, osUtils.getOSInfo().StartsWith("Windows "));
		}

		[Fact]
		public void WSESettingsLoadFromConfigFile()
		{
			CWSEHeaderInfoUtil wse = new CWSEHeaderInfoUtil();
			// The values come from the test config; the expiry is the same setting that
			// ConfigFileValuesAreRead reads as "10", here parsed to an int.
			Assert.True(wse.LoadFromConfigFile());
			Assert.Equal("soap.tcp://127.0.0.1:8080/EPlex", wse.WSEOutboundEndpointRefDest);
			Assert.Equal(10, wse.WSEOutboundSecurityExpiry);
		}

		[Theory]
		[InlineData(eEncryptMode.None, "None")]
		[InlineData(eEncryptMode.DES, "DES")]
		[InlineData(eEncryptMode.TRIPLEDES, "Triple DES")]
		public void EnumStringValues(eEncryptMode mode, string text)
		{
			// ToStringValue returns the member's assigned text, which can differ from its name, as
			// "Triple DES" does for TRIPLEDES; FromStringValue maps that text back to the member.
			Assert.Equal(text, mode.ToStringValue());
			Assert.Equal(mode, mode.FromStringValue(typeof(eEncryptMode), text));
		}

		[Fact]
		public void EnumStringValuesMissing()
		{
			// Text that matches no member gives null, and a member with no assigned text gives an
			// empty string.
			Assert.Null(eEncryptMode.DES.FromStringValue(typeof(eEncryptMode), "TripleDES"));
			Assert.Equal(string.Empty, eSymelorLanguages.French.ToStringValue());
		}
	}
}
