/*
 * Drives the converter's main window and its two conversion classes. xUnit makes a new instance
 * per test, so the constructor resets the saved settings and opens a fresh Main window, and
 * Dispose closes it. Helpers find controls by name, call private event handlers by reflection, and
 * type into text boxes as a user would. Tests share Settings.Default and real windows, and the
 * assembly attribute makes them run one after another. Input files come from the JalreMex test
 * helpers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AirStar_ISOXML_Konverter.Properties;
using Mivivel.JalreMex.Tests;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AirStar_ISOXML_Konverter.Tests
{
    /// <summary>
    /// The window as the program starts it, shown under Xvfb.
    /// </summary>
    public class KonverterTests : IDisposable
    {
        /// <summary>
        /// This is the window under test; a test that closes and reopens it assigns the new window
        /// here.
        /// </summary>
        private Main form;

        public KonverterTests()
        {
            // The reset comes before Open so that the window loads default settings.
            Settings.Default.Reset();
            form = Open();
        }

        public void Dispose()
        {
            // A test may already have closed the window itself.
            if (form != null && !form.IsDisposed)
                form.Close();
        }

        private static Main Open()
        {
            var main = new Main();
            // DoEvents handles the messages queued by Show, so the window has finished loading
            // before a test reads it.
            main.Show();
            Application.DoEvents();
            return main;
        }

        private T Get<T>(string name) where T : Control
        {
            // The search includes nested controls, and Single fails the test if the name is
            // missing or found twice.
            return (T)form.Controls.Find(name, true).Single();
        }

        private void Invoke(string method)
        {
            // This finds a private instance handler by name and calls it with a null sender and
            // null event args.
            typeof(Main).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, null });
        }

        private void Type(string textBox, string text)
        {
            var box = Get<TextBox>(textBox);
            // Setting focus and Modified makes the change look like a user edit.
            form.ActiveControl = box;
            box.Text = text;
            box.Modified = true;
        }

        [Fact]
        public void StartShowsThreeGermanTabsAndClosingKeepsTabAndPaths()
        {
            var tabs = Get<TabControl>("tabDirection");
            Assert.Equal(3, tabs.TabPages.Count);
            Assert.Equal("Konvertieren", Get<Button>("cmdDoConvert").Text);
            Assert.Equal("Feldgrenzen", Get<CheckBox>("chkA2IBoundaries").Text);
            // After the reset an installation UUID exists, and the info link shows it.
            Guid uuid = Settings.Default.InstallationUUID;
            Assert.NotEqual(Guid.Empty, uuid);
            Assert.Equal(uuid.ToString(), Get<LinkLabel>("lnkInfUUID").Text);

            string folder = IsoToS3Tests.NewFolder();
            tabs.SelectedIndex = 1;
            Type("txtI2ATarget", folder);
            // Closing saves the settings and Reload reads them back. The reopened window must then
            // show tab 1, the typed path and the same UUID.
            form.Close();
            Settings.Default.Reload();

            form = Open();
            Assert.Equal(1, Get<TabControl>("tabDirection").SelectedIndex);
            Assert.Equal(folder, Get<TextBox>("txtI2ATarget").Text);
            Assert.Equal(uuid, Settings.Default.InstallationUUID);
        }

        [Fact]
        public void EnglishFlagSwitchesWindowAndMessagesAndIsKept()
        {
            var flag = Get<PictureBox>("picInfFlagUK");
            // PictureBox has no public click method, so the protected OnClick is invoked.
            typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(flag, new object[] { EventArgs.Empty });

            Assert.Equal("Convert", Get<Button>("cmdDoConvert").Text);
            Assert.Equal("Field boundaries", Get<CheckBox>("chkA2IBoundaries").Text);
            // The resource lookup used for messages follows the language switch too.
            Assert.Equal("The conversion failed.", l10n.GetString("ConversionDidFail"));
            form.Close();
            Settings.Default.Reload();
            // The language choice is saved when the window closes.
            Assert.Equal("en", Settings.Default.UILanguage);
        }

        [Fact]
        public void AirStarToIsoxmlReplacesTheOldDataSet()
        {
            string dir = IsoToS3Tests.NewFolder();
            string source = S3ToIsoTests.WriteS3File(dir);
            string targetDir = Directory.CreateDirectory(Path.Combine(dir, "iso")).FullName;
            // A stale time log XML and an unrelated text file are placed in the target first.
            File.WriteAllText(Path.Combine(targetDir, "TLG00007.xml"), "<old/>");
            File.WriteAllText(Path.Combine(targetDir, "notes.txt"), "stays");

            string message;
            // The target is given as the path of TASKDATA.XML, not as the folder.
            bool ok = new ConvertAirStar2ISOXML().doConvert(new List<string> { source }, Path.Combine(targetDir, "TASKDATA.XML"), true, true, true, out message);

            Assert.True(ok, message);
            // Ordinal sorting puts upper-case names first. The old TLG00007.xml is gone, while
            // notes.txt stays.
            Assert.Equal(new[] { "TASKDATA.XML", "TLG00001.bin", "TLG00001.xml", "notes.txt" }, Directory.GetFiles(targetDir).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
            Assert.StartsWith("Konvertierung erfolgreich: 3 Datei(en)", message);
            Assert.Contains(targetDir, message);
        }

        [Fact]
        public void IsoxmlToAirStarWritesTemplatesAndReportsBadInput()
        {
            string dir = IsoToS3Tests.NewFolder();
            string taskData = IsoToS3Tests.WriteTaskData(dir, IsoToS3Tests.Point(52.0, 10.0), IsoToS3Tests.Point(52.0, 10.001), IsoToS3Tests.Point(52.001, 10.001));
            string target = Directory.CreateDirectory(Path.Combine(dir, "gp")).FullName;
            File.WriteAllText(Path.Combine(target, "old.tem"), "x");
            var converter = new ConvertISOXML2AirStar("Test");
            string message;

            Assert.True(converter.doConvert(taskData, target, "{S3}", true, true, true, out message), message);
            // The old template is gone, leaving only the new one.
            Assert.Equal(new[] { "Spritze_Acker_Sud.tem" }, Directory.GetFiles(target).Select(Path.GetFileName));
            Assert.StartsWith("Konvertierung erfolgreich: 1 Datei(en)", message);

            string empty = Path.Combine(dir, "empty.xml");
            File.WriteAllText(empty, "");
            // An empty source file gives the same message as a missing one.
            Assert.False(converter.doConvert(empty, target, "{S3}", true, true, true, out message));
            Assert.StartsWith("Die Quelldatei \"" + empty + "\" existiert nicht oder ist leer.", message);
            Assert.False(converter.doConvert(taskData, Path.Combine(dir, "missing"), "{S3}", true, true, true, out message));
            Assert.Contains("missing", message);
            // Neither failed run changes the target folder.
            Assert.Single(Directory.GetFiles(target));
        }

        [Fact]
        public void StatusLinesEnableConvertOnlyForValidPaths()
        {
            string dir = IsoToS3Tests.NewFolder();
            var convert = Get<Button>("cmdDoConvert");
            Get<TabControl>("tabDirection").SelectedIndex = 1;

            Type("txtI2ASource", Path.Combine(dir, "nothing.xml"));
            Type("txtI2ATarget", dir);
            // The timer handler is called directly so that the status check runs at once.
            Invoke("timer_Tick");
            Assert.False(convert.Enabled);
            // With a missing source, the button stays disabled and the source status turns red.
            Assert.Equal(System.Drawing.Color.Red, Get<Label>("lblI2ASourceInfo").ForeColor);

            // A one-point boundary is enough for the status check to accept the source.
            string taskData = IsoToS3Tests.WriteTaskData(dir, IsoToS3Tests.Point(52.0, 10.0));
            File.WriteAllText(Path.Combine(dir, "old.tem"), "x");
            Type("txtI2ASource", taskData);
            Type("txtI2ATarget", dir);
            Invoke("timer_Tick");
            Assert.True(convert.Enabled);
            Assert.Equal(System.Drawing.Color.Blue, Get<Label>("lblI2ATargetInfo").ForeColor);

            // Tab 0 checks the other direction, where a target inside a missing folder disables
            // the button.
            Get<TabControl>("tabDirection").SelectedIndex = 0;
            Type("txtA2ITarget", Path.Combine(dir, "missing", "TASKDATA.XML"));
            Invoke("timer_Tick");
            Assert.False(convert.Enabled);
            Assert.Equal("Bitte wählen Sie einen vorhandenen Ordner aus.", Get<Label>("lblA2ITargetStatus").Text);
        }
    }
}
