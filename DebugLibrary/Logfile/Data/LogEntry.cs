/*
 * One log record with its send state; LogEntryList is the top-level JSON array of the log file.
 */
using System;
using System.Security.Policy;

namespace DebugLibrary.Logfile.Data
{
    /// <summary>
    /// New entries start as Neu; SendToJira sets Versendet on success, and SendNewEntries sets
    /// NichtVersendet on failure.
    /// </summary>
    public enum Bearbeitungsstatus
    {
        Neu = 0,
        Versendet = 1,
        NichtVersendet = 2
    }

    public class LogEntry
    {
        public LogEntry()
        {
            this.Status = Bearbeitungsstatus.Neu;
        }

        public Bearbeitungsstatus Status { get; set; }
        public DateTime Datum { get; set; }
        public string Fehlerbezeichnung { get; set; }
        public string Kundennummer { get; set; }
        public string Produktname { get; set; }
        public string Version { get; set; }
        public string Logdaten { get; set; }
    }
    public class LogEntryList: System.Collections.Generic.List<LogEntry>
    {
    }
}
