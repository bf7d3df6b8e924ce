/*
 * Sends an application's messages to the Windows Application event log under a source named after
 * the application. Every overload picks an entry type and hands the text to WriteEntry(message,
 * entryType), which registers the source before its first write. Errors built from an exception
 * carry its full ToString text, stack trace included.
 */
using System;
using System.Diagnostics;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Writes the messages of an application to the Application event log under the application's name.
    /// </summary>
    [Serializable]
    public class LogMessages
    {
        /// <summary>
        /// Event source name: the appName given to the constructor, used both to register the
        /// source and to tag each entry.
        /// </summary>
        private string m_Source;

        public LogMessages(string appName)
        {
            m_Source = appName;
        }

        public void LogError(string message)
        {
            WriteEntry(message, EventLogEntryType.Error);
        }

        public void LogError(Exception e)
        {
            WriteEntry(e.ToString(), EventLogEntryType.Error);
        }

        public void LogError(string message, Exception e)
        {
            WriteEntry(message + Environment.NewLine + e.ToString(), EventLogEntryType.Error);
        }

        public void LogWarning(string message)
        {
            WriteEntry(message, EventLogEntryType.Warning);
        }

        public void LogMessage(string message)
        {
            WriteEntry(message, EventLogEntryType.Information);
        }

        public void WriteEntry(string message)
        {
            WriteEntry(message, EventLogEntryType.Information);
        }

        public void WriteEntry(string message, EventLogEntryType entryType)
        {
            try
            {
                // Creating a source usually needs administrative rights; when that or the write
                // fails, the empty catch below drops the entry.
                if (!EventLog.SourceExists(m_Source))
                {
                    EventLog.CreateEventSource(m_Source, "Application");
                }
                EventLog.WriteEntry(m_Source, message, entryType);
            }
            catch
            {
                // an event log that cannot be written must not stop the caller
            }
        }
    }
}
