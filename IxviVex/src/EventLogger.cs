/*
 * Writes a message to the Windows Application event log under the ApplicationName source, with a
 * fresh EventLog handle opened and disposed on each call.
 */
using System.Diagnostics;

namespace IxviVex
{
    public static class EventLogger
    {
        public static string ApplicationName = "IxviVex";

        public static void Log(string message, EventLogEntryType type = EventLogEntryType.Information)
        {
            using (EventLog eventLog = new EventLog("Application"))
            {
                eventLog.Source = ApplicationName;
                eventLog.WriteEntry(message, type);
            }
        }
    }
}
