/*
 * Checks the weekly usage report sent to an issue tracker. SetWeekDue resets the settings, points
 * the tracker URL at a local address, and stores week 201901 with some usage counts. Start then
 * calls JodReporting.Init with a report file in a fresh folder. One test catches the report with a
 * local Tracker server; the other sends to a closed port through the main window and checks the
 * entry left behind.
 */
using System;
using System.IO;
using System.Windows.Forms;
using AirStar_ISOXML_Konverter.Properties;
using DebugLibrary.Logfile;
using DebugLibrary.Logfile.Data;
using Mivivel.JalreMex.Tests;
using TrackerStandIn;
using Xunit;

namespace AirStar_ISOXML_Konverter.Tests
{
    public class UsageReportTests
    {
        private static void SetWeekDue(string trackerUrl)
        {
            var settings = Settings.Default;
            settings.Reset();
            settings["TrackerUrl"] = trackerUrl;
            // The stored week is 201901, so the next start finds a new week.
            settings.UsageYearNWeek = 201901;
            // Each direction has a current and a lifetime count, and the report shows them as
            // lifetime/current.
            settings.UsageA2ICount = 2;
            settings.UsageA2ICountLifetime = 5;
            settings.UsageI2ACount = 1;
            settings.UsageI2ACountLifetime = 3;
        }

        private static string Start(string trackerUrl)
        {
            SetWeekDue(trackerUrl);
            string report = Path.Combine(IsoToS3Tests.NewFolder(), "report.json");
            JodReporting.Init("Konverter", "1.0", "uuid-1", report);
            return report;
        }

        [Fact]
        public void NewWeekSendsOneWeeklyReportAndResetsTheCounters()
        {
            var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            string url = "http://127.0.0.1:" + ((System.Net.IPEndPoint)probe.LocalEndpoint).Port + "/rest/api/2/issue/";
            probe.Stop();
            using (var tracker = new Tracker(url))
            {
                tracker.Start();
                string report = Start(url);

                var fields = Assert.Single(tracker.Received);
                Assert.Contains("Produkt: Konverter, Kunde: uuid-1, Fehler: Weekly Report", (string)fields["summary"]);
                // 3/1 and 5/2 are the lifetime/current counts stored by SetWeekDue.
                Assert.Contains("YearNWeek: 201901, IsoXml2AirStar: 3/1, AirStar2IsoXml: 5/2", (string)fields["description"]);
                // The weekly counters are cleared, while the lifetime counts stay.
                Assert.Equal(0, Settings.Default.UsageA2ICount);
                Assert.Equal(0, Settings.Default.UsageI2ACount);
                Assert.Equal(5, Settings.Default.UsageA2ICountLifetime);
                // After sending, nothing is left pending in the report file.
                Assert.Empty(new LogEntries(Path.GetDirectoryName(report), "report.json").Entries);
            }
        }

        [Fact]
        public void StartWithMissingDataFolderKeepsTheReportUnsentThere()
        {
            // Port 1 on loopback is used so that sending is expected to fail.
            SetWeekDue("http://127.0.0.1:1/rest/api/2/issue/");
            var main = new Main();
            // The data folder that Main computes for its own assembly.
            string dataFolder = Environment.GetEnvironmentVariable("AS2ISO_DATA");
            // The folder is removed so that Main has to create it again.
            if (Directory.Exists(dataFolder))
                Directory.Delete(dataFolder, true);
            main.Show();
            Application.DoEvents();
            main.Close();

            // The report stays as a single entry in the data folder, not marked Versendet, while
            // the weekly counter is still cleared.
            var entry = Assert.Single(new LogEntries(dataFolder, "report.json").Entries);
            Assert.Equal("Weekly Report", entry.Fehlerbezeichnung);
            Assert.NotEqual(Bearbeitungsstatus.Versendet, entry.Status);
            Assert.Equal(0, Settings.Default.UsageA2ICount);
        }
    }
}
