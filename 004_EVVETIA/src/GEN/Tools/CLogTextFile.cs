using System;
using System.IO;

namespace EVVETIA.GEN.Tools
{
	/// <summary>
	/// Text log file: opened, written line by line, then closed.
	/// </summary>
	public class CLogTextFile
	{
		public enum eOpenMode
		{
			Write
		}

		private StreamWriter m_Writer;

		public CLogTextFile()
		{
			FileDirectory = AppDomain.CurrentDomain.BaseDirectory;
			FileName = string.Empty;
			AccessMode = eOpenMode.Write;
		}

		/// <summary>
		/// Directory of the file (the application's directory unless set); when empty the file name stands on its own.
		/// </summary>
		public string FileDirectory { get; set; }

		public string FileName { get; set; }

		public eOpenMode AccessMode { get; set; }

		/// <summary>
		/// Open the file for writing: lines are added after those already in the log.
		/// </summary>
		public void Open()
		{
			m_Writer = new StreamWriter(Path.Combine(FileDirectory ?? string.Empty, FileName), true);
		}

		public void WriteLine(string sLine)
		{
			m_Writer.WriteLine(sLine);
		}

		public void Close()
		{
			if (m_Writer != null)
			{
				m_Writer.Close();
				m_Writer = null;
			}
		}
	}
}
