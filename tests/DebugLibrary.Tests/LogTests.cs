using System;
using System.IO;
using System.Text;
using DebugLibrary;
using DebugLibrary.Logfile;
using DebugLibrary.Logfile.Data;
using TrackerStandIn;
using Xunit;

namespace DebugLibrary.Tests
{
    public class LogTests
    {
        /// <summary>
        /// Each test gets its own folder, named by a GUID under the temp path, so log files from
        /// other tests or runs are not shared.
        /// </summary>
        private static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void LogEntriesWriteAndReloadTheirJsonFile()
        {
            string dir = NewFolder();
            var log = new LogEntries(dir, "report.json");
            Assert.Empty(log.Entries);
            log.Entries.Add(new LogEntry { Fehlerbezeichnung = "Weekly Report", Produktname = "Konverter", Status = Bearbeitungsstatus.Versendet });
            log.Write();

            // The trailing slash checks that a folder given with a separator still finds the same
            // report.json.
            var reloaded = new LogEntries(dir + "/", "report.json");
            Assert.Single(reloaded.Entries);
            Assert.Equal("Weekly Report", reloaded.Entries[0].Fehlerbezeichnung);
            Assert.Equal(Bearbeitungsstatus.Versendet, reloaded.Entries[0].Status);
        }

        [Fact]
        public void MalformedLogFileStartsAnEmptyListAndIsKept()
        {
            string dir = NewFolder();
            File.WriteAllText(Path.Combine(dir, "Errorlog.json"), "{ not json");
            // A null file name is expected to fall back to Errorlog.json, the file written above.
            // The last assert expects Write to leave a file it could not parse unchanged.
            var log = new LogEntries(dir, null);
            Assert.Empty(log.Entries);
            log.Entries.Add(new LogEntry { Fehlerbezeichnung = "Weekly Report" });
            log.Write();
            Assert.Equal("{ not json", File.ReadAllText(Path.Combine(dir, "Errorlog.json")));
        }

        [Fact]
        public void AlternativeLoginIsReadFromItsCodedFile()
        {
            string file = Path.Combine(NewFolder(), "AltCred.txt");
            const string key = "@";
            // Both lines are XOR-coded with the same one-character key and written as windows-1252
            // text, one line each for user and password.
            File.WriteAllLines(file, new[] { XOREncode.XORcoding("reporter@example.test", key), XOREncode.XORcoding("secret", key) }, Encoding.GetEncoding("windows-1252"));
            AlterCred.SetFileName(file);
            AlterCred.SetKey(key);

            string user = "default", password = "default";
            AlterCred.GetAlterCredentials(ref user, ref password);
            Assert.Equal("reporter@example.test", user);
            Assert.Equal("secret", password);

            // With the file missing, the ref arguments are expected to keep the values passed in.
            AlterCred.SetFileName(file + ".missing");
            user = "default";
            AlterCred.GetAlterCredentials(ref user, ref password);
            Assert.Equal("default", user);
        }

        internal static string FreeUrl()
        {
            var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            int port = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return "http://127.0.0.1:" + port + "/rest/api/2/issue/";
        }

        [Fact]
        public void EntrySentToTheTrackerIsMarkedSentInTheLog()
        {
            string dir = NewFolder();
            string url = FreeUrl();
            using (var tracker = new Tracker(url))
            {
                tracker.Start();
                DebugLib.Init(Path.Combine(dir, "report.json"), url, "MOB", "Linux");
                DebugLib.InitCommonEntryValues("Konverter", "1.0", "4711");
                DebugLib.AddNewEntry("Absturz", "Stack");

                var issue = Assert.IsType<JiraIssue>(DebugLib.SendToJira(DebugLib.Entries[0]));
                Assert.Equal("MOB-1", issue.key);
                // The summary is expected to be built from the first and third values given to
                // InitCommonEntryValues and the error text given to AddNewEntry.
                Assert.Equal("Produkt: Konverter, Kunde: 4711, Fehler: Absturz", (string)tracker.Received[0]["summary"]);
                // Reloading the file checks that the sent status was written to disk and not only
                // set in memory.
                Assert.Equal(Bearbeitungsstatus.Versendet, new LogEntries(dir, "report.json").Entries[0].Status);
            }
        }
    }
}
