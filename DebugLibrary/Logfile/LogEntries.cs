/*
 * Reads the error log list from one JSON file when constructed, and serializes the whole list back
 * over that file on each Write, so changes made through Entries reach disk only when Write is
 * called. Each instance owns its own path and list.
 */
using DebugLibrary.Logfile.Data;
using Newtonsoft.Json;
using System;
using System.IO;

namespace DebugLibrary.Logfile
{
    public class LogEntries
    {
        public LogEntries(string logfilePath, string logfileTitle)
        {
            logFileName = logfilePath;
            if (string.IsNullOrEmpty(logFileName))
                logFileName = Directory.GetCurrentDirectory();

            // Adds a separator only when one is missing: "logs" becomes "logs/", while "logs\"
            // stays, so the default title then gives "logs/Errorlog.json".
            switch (logFileName[logFileName.Length - 1])
            {
                case '/':
                case '\\':
                    break;
                default:
                    logFileName += '/';
                    break;
            }

            if (string.IsNullOrEmpty(logfileTitle))
                logFileName += "Errorlog.json";
            else
                logFileName += logfileTitle;

            // A missing, unreadable or malformed file leaves an empty list; an existing file that
            // could not be read is kept, Write leaves it alone.
            try
            {
                using (StreamReader sr = new StreamReader(logFileName))
                {
                    JsonSerializer serializer = new JsonSerializer();
                    // A file holding JSON null deserializes to null, which the check below turns
                    // into an empty list.
                    logEntries = (LogEntryList)serializer.Deserialize(sr, typeof(LogEntryList));
                }
            }
            catch (Exception)
            {
                unreadableFileKept = File.Exists(logFileName);
            }

            if (logEntries == null)
                logEntries = new LogEntryList();
        }

        public LogEntryList Entries { get => logEntries; set => logEntries = value; }

        public void Write()
        {
            if (unreadableFileKept)
                return;
            // StreamWriter replaces the file's content, so entries removed from the list also
            // disappear from disk.
            using (StreamWriter sw = new StreamWriter(logFileName))
            {
                JsonSerializer serializer = new JsonSerializer();
                serializer.Serialize(sw, logEntries);
            }
        }

        private string logFileName;
        private LogEntryList logEntries;
        private bool unreadableFileKept;
    }
}
