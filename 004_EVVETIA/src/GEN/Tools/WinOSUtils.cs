/*
 * Builds a readable Windows name from Environment.OSVersion and, as a side effect, records the
 * detected version and processor width in two public fields. getOSInfo maps the platform and the
 * major and minor numbers to a label and an enum value. It then appends the service pack and calls
 * getOSArchitecture, which sets ProcessorArchitecture and returns 32 or 64. Both fields keep their
 * defaults until getOSInfo has run, and they stay unchanged when the version is not recognised,
 * because the architecture step is then skipped. The private trace helpers write to the debug file
 * through EVVETIATools only when the WriteDebugInfoFile setting is exactly "1".
 */
using System;
using System.Collections.Generic;
using System.Configuration;

namespace EVVETIA.GEN.Tools
{
	public class WinOSUtils
	{
		public enum eWindowsVersion
		{
			None   = 0,
			Win95  = 1,
			Win98SE = 2,
			Win98  = 3,
			WinME  = 4,
			WinNT31= 5,
			WinNT4 = 6,
			Win2000= 7,
			WinXP  = 8,
			WinVista = 9,
			Win7 = 10,
			Win8 = 11
		}

		public enum eProcessorArchitecture
		{
			None    = 0,
			W32Bit  = 1,
			W64Bit  = 2
		}

		public WinOSUtils.eWindowsVersion WindowsVersion;
		public WinOSUtils.eProcessorArchitecture ProcessorArchitecture;
		//http://msdn.microsoft.com/en-us/library/ms724832(VS.85).aspx

		public WinOSUtils()
		{
		}

		public string getOSInfo() 
		{
			//Get Operating system information.

			string sOS = "";
			OperatingSystem os = Environment.OSVersion;
			Version vs = os.Version;

			switch (os.Platform) 
			{
				case PlatformID.Win32Windows:
					switch (vs.Minor)
					{
						case 0:
							sOS = "95";
							WindowsVersion = eWindowsVersion.Win95;
							break;
						case 10:
							if (vs.Revision.ToString() == "2222A")
							{
								sOS = "98SE";
								WindowsVersion = eWindowsVersion.Win98SE;
								break;
							}
							else
							{
								sOS = "98";	
								WindowsVersion = eWindowsVersion.Win98;
							}
							break;
						case 90:
							sOS = "Me";
							WindowsVersion = eWindowsVersion.WinME;
							break;
					}
					break;
				case PlatformID.Win32NT:
					switch (vs.Major) 
					{
						case 3:
							sOS = "NT 3.51";
							WindowsVersion = eWindowsVersion.WinNT31;
							break;
						case 4:
							sOS = "NT 4.0";
							WindowsVersion = eWindowsVersion.WinNT4;
							break;
						case 5:
							if (vs.Minor == 0)
							{
								sOS = "2000";
								WindowsVersion = eWindowsVersion.Win2000;
							}
							else
							{
								sOS = "XP";
								WindowsVersion = eWindowsVersion.WinXP;
							}
							break;
						// Minor 0 is Vista and minor 1 is Windows 7. Any higher minor is stored as
						// Win8, with the text "8" for minor 2 and "8.1" otherwise, so minor 3
						// gives "8.1".
						case 6:
							if (vs.Minor == 0)
							{
								sOS = "Vista";
								WindowsVersion = eWindowsVersion.WinVista;
							}
							else if (vs.Minor == 1)
							{
								sOS = "7";
								WindowsVersion = eWindowsVersion.Win7;
							}
							else
							{
								sOS = vs.Minor == 2 ? "8" : "8.1";
								WindowsVersion = eWindowsVersion.Win8;
							}
							break;
					}
					break;
			}
			// For example, NT 5.1 with "Service Pack 3" on a 64-bit machine yields "Windows XP
			// Service Pack 3 64-bit". An empty service pack string adds nothing.
			if (sOS != "") 
			{
				sOS = "Windows " + sOS;
				if (os.ServicePack != "") 
				{
					sOS = sOS + " " + os.ServicePack;
				}
				sOS = sOS + " " + getOSArchitecture().ToString() + "-bit";
			}
			else
			{
				sOS = string.Empty;

			}
			return sOS;
		}

		private int getOSArchitecture()
		{
			int bits;
			ProcessorArchitecture = 0;
			// Method 1: This method works for NT4 to Win7/Vista64                                    
			string s = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432");
			// PROCESSOR_ARCHITEW6432 is read first, and PROCESSOR_ARCHITECTURE only when it is
			// missing or empty. The result is 32 when both are empty or the value begins with
			// "x86" ignoring case, and 64 otherwise, so "AMD64" gives 64.
			if (String.IsNullOrEmpty(s))
				s = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
			//This will work | Win 32/Win7'vista x64                                     
			bits = String.IsNullOrEmpty(s) || String.Compare(s, 0, "x86", 0, 3, true) == 0 ? 32 : 64;
			switch (bits)
			{
				case 32:
					ProcessorArchitecture = eProcessorArchitecture.W32Bit;
					break;
				case 64:
					ProcessorArchitecture = eProcessorArchitecture.W64Bit;
					break;
				default:
					ProcessorArchitecture = eProcessorArchitecture.W32Bit;//default 32bits
					break;
			}
			return bits;
		}
		private void WriteTraceMesg(string mesg)
		{
			// The null and empty checks keep ToString from running on a missing key.
			// WriteToDebugFile also tests its own flag, which is set when an EVVETIATools instance
			// is constructed, so output needs both to be on.
			if (ConfigurationManager.AppSettings["WriteDebugInfoFile"] != null
				&& ConfigurationManager.AppSettings["WriteDebugInfoFile"].ToString() != string.Empty
				&& ConfigurationManager.AppSettings["WriteDebugInfoFile"].ToString() == "1")
			{
				EVVETIATools.WriteToDebugFile(mesg);
			}
		}
		private void TraceEnvironmentVariables()
		{
			string sOutput = string.Empty;
			if (ConfigurationManager.AppSettings["WriteDebugInfoFile"] != null
				&& ConfigurationManager.AppSettings["WriteDebugInfoFile"].ToString() != string.Empty
				&& ConfigurationManager.AppSettings["WriteDebugInfoFile"].ToString() == "1")
			{
				System.Collections.IDictionary environmentVariables = Environment.GetEnvironmentVariables();

				sOutput = string.Empty;
				EVVETIATools.WriteToDebugFile("\r\nEnvironment Variables\r\n");
				foreach (System.Collections.DictionaryEntry de in environmentVariables)
				{
					// Each variable becomes one "[name]: value" line, and the whole string is
					// written in a single call after the header.
					sOutput += string.Format("[{0}]: {1}", de.Key, de.Value) + "\r\n";
				}
				EVVETIATools.WriteToDebugFile(sOutput);
			}
		}
	}
}
