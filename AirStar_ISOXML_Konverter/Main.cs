/*
 * Runs a converter dialog with two directions: one tab turns a list of source files into an ISOXML
 * target file (A2I), another turns one ISOXML file into files in a target folder (I2A), and an
 * info tab handles language, links and the installation id. Main_Load restores paths and options
 * from user settings and registry overrides, and Main_FormClosed writes them back. Edits and
 * browse dialogs update the path fields and set the text box's Modified flag. timer_Tick then
 * re-runs the matching status method, which writes "{OK}" or "" into the box's Tag, and enables
 * the convert button only when both boxes of the active tab hold "{OK}".
 */
using System;
using System.Globalization;
using System.Threading;
using System.Configuration;
using System.IO;
using System.Resources;
using System.Reflection;
using System.Collections.Specialized;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Linq;
using System.Diagnostics;

namespace AirStar_ISOXML_Konverter {
  public partial class Main : Form {

    /// <summary>
    /// Class-wide logger; Main_Load writes its exception here before rethrowing it.
    /// </summary>
    private static log4net.ILog log = Mivivel.General.AcLogManager.GetLogger(typeof(Main));

    /// <summary>
    /// Set by setLanguage and read by every status method and browse dialog for filter and message
    /// strings, so setLanguage must run before any of them.
    /// </summary>
    public static ResourceManager rm;

    /// <summary>
    /// Read from the registry in Main_Load; used for the window caption, the info text, message box
    /// titles and the I2A converter.
    /// </summary>
    private string appTitle;

    // A2I ('AirStar2ISO') settings
    private List<string> a2iSourceFiles;
    /// <summary>
    /// Filter indexes remember the last choice in each dialog; the browse handlers only reuse a
    /// stored value in 0..3 and use 0 otherwise.
    /// </summary>
    private int a2iSourceFilter;
    /// <summary>
    /// Kept in step with txtA2ITarget either by the browse dialog or by typing while the box has
    /// focus.
    /// </summary>
    private string a2iTargetFile;
    private int a2iTargetFilter;
    // I2A ('ISO2AirStar') settings
    private string i2aSourceFile;
    /// <summary>
    /// Persisted like the A2I values in Main_FormClosed and restored in Main_Load.
    /// </summary>
    private int i2aSourceFilter;
    /// <summary>
    /// Must name an existing folder for i2aTargetStatus to report it as valid.
    /// </summary>
    private string i2aTargetDirectory;
    private int i2aTargetFilter;

    /// <summary>
    /// Defaults only; Main_Load replaces each of these with a registry value when one is present.
    /// </summary>
    private string URL_CES = @"http://www.agri-electronics.example";
    private string URL_UPDATES = @"https://updates.agri-electronics.example";
    private string URL_DISCLAIMER_EN = @"https://privacy.agri-electronics.example/dpi/en/customer/5001";
    private string URL_DISCLAIMER_DE = @"https://privacy.agri-electronics.example/dpi/de/customer/5001";

    // minimize amount of 'full checks' (existing directories & files)
    private DateTime a2iFullCheck_LAST = new DateTime(1990, 1, 1);
    /// <summary>
    /// An old start value makes the first timer_Tick on each tab run a full check at once instead
    /// of waiting five seconds.
    /// </summary>
    private DateTime i2aFullCheck_LAST = new DateTime(1990, 1, 1);

    /// <summary>
    /// The environment variable is set before InitializeComponent, so it already exists for this
    /// process while the form's components are being built.
    /// </summary>
    public Main() {
      // The per-user config file path gives the folder used for the variable below and for
      // report.json in Main_Load.
      var userConfigFilePath = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath;
      var userLocalAppDataFolder = Path.GetDirectoryName(userConfigFilePath);
      // Only the current process sees this variable, because of EnvironmentVariableTarget.Process.
      Environment.SetEnvironmentVariable("AS2ISO_DATA", userLocalAppDataFolder, EnvironmentVariableTarget.Process);
      InitializeComponent();
    }

    /// <summary>
    /// Order matters here: language first (it fills rm and the info texts), then the UUID, window
    /// position, tab, reporting and path fields, and last a forced timer_Tick so the status labels
    /// and convert button are right before the form shows.
    /// </summary>
    private void Main_Load(object sender, EventArgs e) {
      try {
        // *****************************************************************
        string regKey = @"SOFTWARE\WOW6432Node\mivivel\AirStar ISOXML Konverter";
        // Default to German as UI language !
        var defaultUILang = Extensions.GetRegistryValueEx(regKey, "Language", "de");
        // Each registry read passes the current value as the fallback, so a missing key keeps the
        // built-in default.
        appTitle = Extensions.GetRegistryValueEx(regKey, "AppTitle", "FieldTech GPS-PILOT Konverter");
        URL_CES = Extensions.GetRegistryValueEx(regKey, "UrlPelreniaESystems", URL_CES);
        URL_UPDATES = Extensions.GetRegistryValueEx(regKey, "UrlUpdates", URL_UPDATES);
        URL_DISCLAIMER_EN = Extensions.GetRegistryValueEx(regKey, "UrlDisclaimerEn", URL_DISCLAIMER_EN);
        URL_DISCLAIMER_DE = Extensions.GetRegistryValueEx(regKey, "UrlDisclaimerDe", URL_DISCLAIMER_DE);
        // *****************************************************************
        var settings = Properties.Settings.Default;
        // *****************************************************************
        var uiLang = settings.UILanguage;
        if (String.IsNullOrEmpty(uiLang)) {
          // With no saved language the registry default is applied without being written to
          // UILanguage, so a later registry change still takes effect.
          setLanguage(defaultUILang, false); // do not override user config; there seem to be some problems...
        } else {
          defaultUILang = uiLang;
          // A saved language wins over the registry default and is written back to UILanguage
          // unchanged.
          setLanguage(defaultUILang, true); // already set, validated, etc.
        }
        // An empty Guid means no id was ever created; it is generated once and saved at once.
        if (settings.InstallationUUID == Guid.Empty) {
          settings.InstallationUUID = Guid.NewGuid();
          settings.Save();
          // setLanguage already filled this link before the UUID existed, so a freshly generated
          // id has to be shown again here.
          lnkInfUUID.Text = settings.InstallationUUID.ToString();
        }
        // *****************************************************************
        this.Text = appTitle;
        //
        bool moveToPrimary = true;
        // A stored position of (0,0) counts as unset; any other position is used only if the
        // window would overlap some current screen.
        if (settings.WindowPosition.X != 0 || settings.WindowPosition.Y != 0) {
          Rectangle checkPos = new Rectangle(settings.WindowPosition, Size);
          foreach (Screen s in Screen.AllScreens) {
            if (s.Bounds.IntersectsWith(checkPos)) {
              this.Location = settings.WindowPosition;
              moveToPrimary = false;
              break;
            }
          }
        }
        if (moveToPrimary) {
          Rectangle primScreenBounds = Screen.PrimaryScreen.Bounds;
          // Centers on the primary screen, for example a 1920-wide screen at 0 and a 600-wide form
          // give Left = (1920 - 600) / 2 = 660.
          this.Left = primScreenBounds.Left + (primScreenBounds.Width - this.Width) / 2;
          this.Top = primScreenBounds.Top + (primScreenBounds.Height - this.Height) / 2;
        }
        // *****************************************************************
        tabDirection.SelectedIndex = settings.ActiveTab;
        // *****************************************************************
        toolTip.SetToolTip(lnkInfCES, URL_CES);
        // The disclaimer tooltip is set in setLanguage, because its URL depends on the language.
        toolTip.SetToolTip(lnkInfUpdates, URL_UPDATES);
        // *****************************************************************
        var repFilePath = Path.Combine(
          Path.GetDirectoryName(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath),
          "report.json");
        // Uses the same per-user settings folder as the constructor, with the saved installation
        // id.
        JodReporting.Init(appTitle, Application.ProductVersion, settings.InstallationUUID.ToString(), repFilePath);
        // *****************************************************************
        a2iSourceFiles = new List<string>();
        if (settings.A2I_SourceFiles != null) {
          // Restored source files that no longer exist are dropped from the list, because
          // checkFileList is called with modify set to true.
          a2iSourceFiles.AddRange(settings.A2I_SourceFiles.Cast<string>().ToArray());
          {
            long tmpSize;
            // Only the side effect on the list is needed here; the count and size are ignored.
            checkFileList(a2iSourceFiles, true, out tmpSize);
          }
        }
        // Fills txtA2ISource from the list; its TextChanged handler ignores this because the box
        // does not have focus.
        a2ISourceUpdate();
        a2iSourceFilter = settings.A2I_SourceFilter;
        a2iTargetFile = settings.A2I_TargetFile;
        txtA2ITarget.Text = a2iTargetFile;
        // Setting Modified queues a status check on the next timer_Tick; the text assignment above
        // does not set it.
        txtA2ITarget.Modified = true;
        a2iTargetFilter = settings.A2I_TargetFilter;
        chkA2IBoundaries.Checked = (settings.A2I_Boundaries != 0);
        // The stored flags are ints; any non-zero value counts as checked, matching the -1/0
        // written on close.
        chkA2IGuidancePatterns.Checked = (settings.A2I_GuidancePatters != 0);
        chkA2ILogData.Checked = (settings.A2I_LogData != 0);
        i2aSourceFile = settings.I2A_SourceFile;
        i2aSourceFilter = settings.I2A_SourceFilter;
        i2aTargetFilter = settings.I2A_TargetFilter;
        txtI2ASource.Text = i2aSourceFile;
        txtI2ASource.Modified = true;
        i2aTargetDirectory = settings.I2A_TargetDirectory;
        txtI2ATarget.Text = i2aTargetDirectory;
        txtI2ATarget.Modified = true;
        //
        if (settings.Format == "{S3}") {
          optI2AFormatS3.Checked = true;
        } else {
          optI2AFormatDefault.Checked = true;
        }
        // *****************************************************************
        timer_Tick(null, null);
        // *****************************************************************
      } catch (Exception ex) {
        // The error is logged and then rethrown, so loading does not go on past the first failure.
        log.Error("Main_Load threw an exception.", ex);
        throw ex;
      }
    }

    /// <summary>
    /// Writes back every value Main_Load restores; UILanguage may also have been changed by
    /// setLanguage and is saved by the same Save call.
    /// </summary>
    private void Main_FormClosed(object sender, FormClosedEventArgs e) {
      var settings = Properties.Settings.Default;
      settings.WindowPosition = this.Location;
      settings.ActiveTab = tabDirection.SelectedIndex;
      // A fresh collection is needed because the stored one may be null after a first run.
      settings.A2I_SourceFiles = new StringCollection();
      settings.A2I_SourceFiles.AddRange(a2iSourceFiles.ToArray());
      settings.A2I_SourceFilter = a2iSourceFilter;
      settings.A2I_TargetFile = a2iTargetFile;
      settings.A2I_TargetFilter = a2iTargetFilter;
      // Booleans are stored as -1 or 0.
      settings.A2I_Boundaries = chkA2IBoundaries.Checked ? -1 : 0;
      settings.A2I_GuidancePatters = chkA2IGuidancePatterns.Checked ? -1 : 0;
      settings.A2I_LogData = chkA2ILogData.Checked ? -1 : 0;
      settings.I2A_SourceFile = i2aSourceFile;
      settings.I2A_SourceFilter = i2aSourceFilter;
      settings.I2A_TargetDirectory = i2aTargetDirectory;
      settings.I2A_TargetFilter = i2aTargetFilter;
      // The setting holds "{DEFAULT}" for the non-S3 case, while cmdDoConvert_Click passes "{S10}"
      // to the converter.
      var format = optI2AFormatS3.Checked ? "{S3}" : "{DEFAULT}";
      settings.Format = format;

      settings.Save();
    }

    private void cmdClose_Click(object sender, EventArgs e) {
      this.Close();
    }

    /// <summary>
    /// The forced tick first runs any status checks that are still pending; if they leave the
    /// button disabled, nothing is converted.
    /// </summary>
    private void cmdDoConvert_Click(object sender, EventArgs e) {
      timer_Tick(null, null); // make sure to finish all waiting checks...
      if (!cmdDoConvert.Enabled) {
        return;
      }
      // The timer stays off during conversion so a tick cannot re-enable the button in the middle
      // of it.
      timer.Enabled = false;
      Cursor.Current = Cursors.WaitCursor;
      cmdDoConvert.Enabled = false;
      bool isSuccess;
      string resultInfo;
      var settings = Properties.Settings.Default;
      // The tab's Tag set in the designer decides the direction, not the tab index.
      var selectedTab = tabDirection.SelectedTab.Tag.ToString();
      if (selectedTab == "{AIRSTAR2ISOXML}") {
        var c = new ConvertAirStar2ISOXML();
        // On return, resultInfo holds the text shown to the user; the usage counters below only
        // grow on success.
        isSuccess = c.doConvert(
          a2iSourceFiles,
          a2iTargetFile,
          chkA2IBoundaries.Checked,
          chkA2IGuidancePatterns.Checked,
          chkA2ILogData.Checked,
          out resultInfo);
        if (isSuccess) {
          settings.UsageA2ICount += 1;
          settings.UsageA2ICountLifetime += 1;
          settings.Save();
        }
      } else if (selectedTab == "{ISOXML2AIRSTAR}") {
        // The I2A converter gets "{S3}" or "{S10}" depending on the format option.
        var format = optI2AFormatS3.Checked ? "{S3}" : "{S10}";
        var c = new ConvertISOXML2AirStar(appTitle);
        isSuccess = c.doConvert(
          i2aSourceFile,
          i2aTargetDirectory,
          format,
          true, true, true,
          out resultInfo);
        if (isSuccess) {
          settings.UsageI2ACount += 1;
          settings.UsageI2ACountLifetime += 1;
          settings.Save();
        }
      } else {
        throw new NotSupportedException("Unknown tab tag '" + selectedTab + "'.");
      }
      // A message is shown only when the converter returned text; the icon shows whether it
      // succeeded.
      if (!String.IsNullOrEmpty(resultInfo)) {
        MessageBox.Show(
          resultInfo,
          appTitle,
          MessageBoxButtons.OK,
          isSuccess ? MessageBoxIcon.Information : MessageBoxIcon.Warning
        );
      };
      cmdDoConvert.Enabled = true;
      Cursor.Current = Cursors.Default;
      timer.Enabled = true;
    }

    private void cmdI2ASourceBrowse_Click(object sender, EventArgs e) {
      var dlg = openFileDialog;

      dlg.CheckFileExists = true;
      dlg.CheckPathExists = true;
      dlg.Filter = rm.GetString("I2aSourceFilters");
      dlg.Multiselect = false;
      // A stored index outside 0..3 falls back to 0.
      if (i2aSourceFilter >= 0 && i2aSourceFilter <= 3) {
        dlg.FilterIndex = i2aSourceFilter;
      } else {
        dlg.FilterIndex = 0;
      }
      // The dialog opens in the folder of the current source file, if there is one.
      if (!String.IsNullOrEmpty(i2aSourceFile)) {
        dlg.InitialDirectory = Path.GetDirectoryName(i2aSourceFile);
      }
      if (dlg.ShowDialog() == DialogResult.OK) {
        i2aSourceFile = dlg.FileName;
        i2aSourceFilter = dlg.FilterIndex;
        txtI2ASource.Text = i2aSourceFile;
        txtI2ASource.Modified = true;
      }
    }

    private void cmdI2ATargetBrowse_Click(object sender, EventArgs e) {
      var dir = i2aTargetDirectory;
      // Walks up to the nearest existing parent; for example "C:\a\b\c" with only "C:\a" present
      // gives "C:\a", and if no level exists the result ends up null or empty.
      while (!String.IsNullOrEmpty(dir) && !Directory.Exists(dir)) {
        dir = Path.GetDirectoryName(dir);
      }
      var dlg = new FolderPicker();
      dlg.InputPath = dir;

      // Only an explicit true result changes the folder; cancel leaves the field as it was.
      if (dlg.ShowDialog(this.Handle, false) == true) {
        i2aTargetDirectory = dlg.ResultPath;
        txtI2ATarget.Text = i2aTargetDirectory;
        txtI2ATarget.Modified = true;
      }
    }

    private void cmdA2ISourceBrowse_Click(object sender, EventArgs e) {
      var dlg = openFileDialog;

      dlg.CheckFileExists = true;
      dlg.CheckPathExists = true;
      dlg.Filter = rm.GetString("A2iSourceFilters");
      dlg.Multiselect = true;
      if (a2iSourceFilter >= 0 && a2iSourceFilter <= 3) {
        dlg.FilterIndex = a2iSourceFilter;
      } else {
        dlg.FilterIndex = 0;
      }
      // Multiselect starts in the folder of the first selected file.
      if (a2iSourceFiles != null && a2iSourceFiles.Count > 0) {
        dlg.InitialDirectory = Path.GetDirectoryName(a2iSourceFiles[0]);
      }
      if (dlg.ShowDialog() == DialogResult.OK) {
        // A new selection replaces the whole list rather than adding to it.
        a2iSourceFiles = new List<string>();
        a2iSourceFiles.AddRange(dlg.FileNames);
        a2iSourceFilter = dlg.FilterIndex;
        a2ISourceUpdate();
      }
    }

    /// <summary>
    /// Shows the source list in the text box: empty for no files, the full path for one file, and
    /// quoted file names only for several, for example ["C:\x\a.txt", "C:\x\b.txt"] gives
    /// "\"a.txt\" \"b.txt\"".
    /// </summary>
    private void a2ISourceUpdate() {
      if (a2iSourceFiles == null || a2iSourceFiles.Count == 0) {
        txtA2ISource.Text = "";
      } else if (a2iSourceFiles.Count == 1) {
        txtA2ISource.Text = a2iSourceFiles[0];
      } else {
        string sTemp = "\"" + Path.GetFileName(a2iSourceFiles[0]) + "\"";
        for (int i = 1; i < a2iSourceFiles.Count; i++) {
          sTemp += " \"" + Path.GetFileName(a2iSourceFiles[i]) + "\"";
        }
        txtA2ISource.Text = sTemp;
      }
      // Marks the box so the next tick re-checks the list.
      txtA2ISource.Modified = true;
    }

    /// <summary>
    /// Valid only when at least one listed file exists. The label then shows the count and total
    /// size, and the Tag that timer_Tick reads becomes "{OK}".
    /// </summary>
    private void a2iSourceStatus() {
      string sInfo = rm.GetString("InvalidFileSelection");
      bool okay = false;
      long totalSize;
      int fileCount = checkFileList(a2iSourceFiles, false, out totalSize);
      if (fileCount > 0) {
        sInfo = String.Format(rm.GetString("FileSelectionText_2"), fileCount, Extensions.FormatBytes(totalSize));
        okay = true;
      }
      lblA2ISourceStatus.Text = sInfo;
      lblA2ISourceStatus.ForeColor = okay ? System.Drawing.SystemColors.ControlText : System.Drawing.Color.Red;
      txtA2ISource.Tag = okay ? "{OK}" : "";
    }

    /// <summary>
    /// Red means invalid and blocks conversion. Blue means a valid target whose folder already
    /// holds dataset files, listed together with the count and size. An existing folder with none
    /// of them gives an empty label.
    /// </summary>
    private void a2iTargetStatus() {
      string sInfo = rm.GetString("InvalidTargetFile");
      Color cInfo = Color.Red;
      if (!String.IsNullOrEmpty(a2iTargetFile)) {
        // A null result is treated as an unusable path and leaves the red "invalid target" text.
        var fi = Extensions.SaveFileInfo(a2iTargetFile);
        if (fi != null) {
          if (!fi.Directory.Exists) {
            sInfo = rm.GetString("PleaseSelectAnExistingFolder");
          } else {
            var isoDatasetFiles = Extensions.GetIsoDatasetFiles(fi.DirectoryName);
            // The target file itself is counted too when it exists but is not among the dataset
            // files found, compared without regard to case.
            if (fi.Exists && !isoDatasetFiles.Contains(fi.FullName, StringComparer.InvariantCultureIgnoreCase)) {
              isoDatasetFiles.Add(fi.FullName);
            }
            if (isoDatasetFiles.Count > 0) {
              long totalSize;
              int fileCount = checkFileList(isoDatasetFiles, false, out totalSize);
              sInfo = String.Format(rm.GetString("ExistingFilesWillBeDeleted_3"), fileCount, "ISOXML", Extensions.FormatBytes(totalSize));
              cInfo = Color.Blue;
            } else {
              sInfo = "";
              cInfo = SystemColors.ControlText;
            }
          }
        }
      }
      lblA2ITargetStatus.Text = sInfo;
      lblA2ITargetStatus.ForeColor = cInfo;
      // Anything but red, blue included, lets the target pass.
      txtA2ITarget.Tag = (cInfo != Color.Red) ? "{OK}" : "";
    }

    /// <summary>
    /// The source is valid only if the file exists and is not empty; the label then shows its name
    /// and size.
    /// </summary>
    private void i2aSourceStatus() {
      string sInfo = rm.GetString("InvalidSourceFile");
      bool okay = false;
      if (!String.IsNullOrEmpty(i2aSourceFile)) {
        var fi = Extensions.SaveFileInfo(i2aSourceFile);
        if (fi != null) {
          if (fi.Exists && fi.Length > 0) {
            sInfo = String.Format(rm.GetString("FileSelectionText2_2"), fi.Name, Extensions.FormatBytes(fi.Length));
            okay = true;
          }
        }
      }
      lblI2ASourceInfo.Text = sInfo;
      lblI2ASourceInfo.ForeColor = okay ? System.Drawing.SystemColors.ControlText : System.Drawing.Color.Red;
      txtI2ASource.Tag = okay ? "{OK}" : "";
    }

    /// <summary>
    /// Valid only for an existing folder. Its .tem and .log files are counted and reported in blue
    /// as files that will be deleted; a folder with none of them gives an empty label.
    /// </summary>
    private void i2aTargetStatus() {
      string sInfo = rm.GetString("InvalidTargetFolder");
      Color cInfo = Color.Red;
      if (!String.IsNullOrEmpty(i2aTargetDirectory) && Directory.Exists(i2aTargetDirectory)) {
        var files = Directory.GetFiles(i2aTargetDirectory, "*.tem").ToList();
        files.AddRange(Directory.GetFiles(i2aTargetDirectory, "*.log"));
        if (files.Count > 0) {
          long totalSize;
          int fileCount = checkFileList(files, false, out totalSize);
          sInfo = String.Format(rm.GetString("ExistingFilesWillBeDeleted_3"), fileCount, "GPS-PILOT", Extensions.FormatBytes(totalSize));
          cInfo = Color.Blue;
        } else {
          sInfo = "";
          cInfo = SystemColors.ControlText;
        }
      }
      lblI2ATargetInfo.Text = sInfo;
      lblI2ATargetInfo.ForeColor = cInfo;
      txtI2ATarget.Tag = (cInfo != Color.Red) ? "{OK}" : "";
    }

    private void Main_KeyDown(object sender, KeyEventArgs e) {
    }

    private void cmdA2ITargetBrowse_Click(object sender, EventArgs e) {
      var dlg = saveFileDialog;

      dlg.CheckFileExists = false;
      dlg.CheckPathExists = true;
      dlg.Filter = rm.GetString("A2iTargetFilters");
      if (a2iTargetFilter >= 0 && a2iTargetFilter <= 3) {
        dlg.FilterIndex = a2iTargetFilter;
      } else {
        dlg.FilterIndex = 0;
      }
      dlg.DefaultExt = ".XML";
      if (!String.IsNullOrEmpty(a2iTargetFile)) {
        dlg.InitialDirectory = Path.GetDirectoryName(a2iTargetFile);
        dlg.FileName = a2iTargetFile;
      }
      dlg.OverwritePrompt = true;
      if (dlg.ShowDialog() == DialogResult.OK) {
        a2iTargetFile = dlg.FileName;
        txtA2ITarget.Text = a2iTargetFile;
        txtA2ITarget.Modified = true;
      }
    }

    /// <summary>
    /// Runs every 750 ms (set in the designer) and on demand. Every five seconds both boxes of the
    /// active tab are marked, so changes on disk show up even without edits; for example the first
    /// tick after 5 s, at about 5.25 s, forces a recheck. Otherwise only modified boxes are
    /// checked.
    /// </summary>
    private void timer_Tick(object sender, EventArgs e) {
      bool allOkay = false;
      var selectedTab = tabDirection.SelectedTab.Tag.ToString();
      //
      if (selectedTab == "{AIRSTAR2ISOXML}") {
        if (DateTime.Now - a2iFullCheck_LAST >= TimeSpan.FromSeconds(5)) {
          txtA2ISource.Modified = true;
          txtA2ITarget.Modified = true;
          a2iFullCheck_LAST = DateTime.Now;
        }
        //
        if (txtA2ISource.Modified) {
          a2iSourceStatus();
          txtA2ISource.Modified = false;
        }
        if (txtA2ITarget.Modified) {
          a2iTargetStatus();
          txtA2ITarget.Modified = false;
        }
        // Tags start as "{}" from the designer and are replaced only by status methods, so
        // ToString always has a value to compare here.
        allOkay = txtA2ISource.Tag.ToString() == "{OK}" && txtA2ITarget.Tag.ToString() == "{OK}";
        //
      } else if (selectedTab == "{ISOXML2AIRSTAR}") {
        if (DateTime.Now - i2aFullCheck_LAST >= TimeSpan.FromSeconds(5)) {
          txtI2ASource.Modified = true;
          txtI2ATarget.Modified = true;
          i2aFullCheck_LAST = DateTime.Now;
        }
        //
        if (txtI2ASource.Modified) {
          i2aSourceStatus();
          txtI2ASource.Modified = false;
        }
        if (txtI2ATarget.Modified) {
          i2aTargetStatus();
          txtI2ATarget.Modified = false;
        }
        allOkay = txtI2ASource.Tag.ToString() == "{OK}" && txtI2ATarget.Tag.ToString() == "{OK}";
        //
      } else if (selectedTab == "{INFO}") {
        //
        allOkay = false;
        //
      } else {
        // A tab whose Tag is not one of the three known values stops the tick with an exception.
        throw new NotSupportedException("Unknown tab tag '" + selectedTab + "'.");
      }
      cmdDoConvert.Enabled = allOkay;
    }

    /// <summary>
    /// Only typing counts: text set from code while another control has focus is ignored, so a
    /// multi-file list shown as quoted names is not replaced.
    /// </summary>
    private void txtA2ISource_TextChanged(object sender, EventArgs e) {
      if (this.ActiveControl == sender) {
        var newFilesString = txtA2ISource.Text;
        a2iSourceFiles = new List<string>();
        // Typed text becomes the one-file list only if it names an existing file; otherwise the
        // list is emptied and the status turns red.
        if (!String.IsNullOrEmpty(newFilesString) && File.Exists(newFilesString)) {
          a2iSourceFiles.Add(newFilesString);
        }
      }
    }

    private void txtA2ITarget_TextChanged(object sender, EventArgs e) {
      if (this.ActiveControl == sender) {
        a2iTargetFile = txtA2ITarget.Text;
      }
    }

    /// <summary>
    /// Counts existing files and adds up their sizes. A null list returns -1 with size -1, and an
    /// empty list returns 0 with size 0. With modify set, missing entries are also removed in
    /// place: for example [a (10 bytes), missing, b (20 bytes)] returns 2 with size 30 and leaves
    /// [a, b].
    /// </summary>
    private int checkFileList(List<string> files, bool modify, out long totalSize) {
      totalSize = -1;
      if (files == null) {
        return -1;
      }
      totalSize = 0;
      if (files.Count <= 0) {
        return 0;
      }
      int fileCount = 0;
      for (int i = 0; i < files.Count; i++) {
        var fi = Extensions.SaveFileInfo(files[i]);
        if (fi != null && fi.Exists) {
          fileCount++;
          totalSize += fi.Length;
          continue;
        }
        if (modify) {
          files.RemoveAt(i);
          // Stepping the index back keeps the element that slid into slot i after the removal from
          // being skipped.
          i--;
        }
      }
      return fileCount;
    }

    private void lnkInfUUID_LinkClicked(object sender, LinkLabelLinkClickedEventArgs ev) {
      // Copies the stored id to the clipboard, not the link's text.
      System.Windows.Forms.Clipboard.SetText(Properties.Settings.Default.InstallationUUID.ToString());
    }

    private void lnkInfDisclaimer_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
      // The URL comes from the Tag that setLanguage sets for the current language.
      Process.Start(lnkInfDisclaimer.Tag.ToString());
    }

    private void lnkInfCES_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
      Process.Start(URL_CES);
    }

    private void lnkInfUpdates_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
      Process.Start(URL_UPDATES);
    }

    private void txtI2ASource_TextChanged(object sender, EventArgs e) {
      if (this.ActiveControl == sender) {
        i2aSourceFile = txtI2ASource.Text;
      }
    }

    private void txtI2ATarget_TextChanged(object sender, EventArgs e) {
      if (this.ActiveControl == sender) {
        i2aTargetDirectory = txtI2ATarget.Text;
      }
    }

    /// <summary>
    /// Reapplies the localized designer resources for the given culture to every child control of
    /// the form. The form itself is not included, so its caption stays appTitle.
    /// </summary>
    private void changeLanguage(string lang) {
      ComponentResourceManager crm = new ComponentResourceManager(typeof(Main));
      CultureInfo cInfo = new CultureInfo(lang);
      //
      _clWorker(crm, cInfo, this.Controls);
    }

    /// <summary>
    /// Recurses into tab controls, tab pages and group boxes, matched by exact type, and handles
    /// children before their container. Each control is looked up by its Name, the same key the
    /// designer uses.
    /// </summary>
    private void _clWorker(ComponentResourceManager crm, CultureInfo ci, Control.ControlCollection controlCollection) {
      foreach (Control thisControl in controlCollection) {
        if (thisControl.GetType() == typeof(TabControl)) {
          TabControl thisTabControl = (TabControl)thisControl;
          _clWorker(crm, ci, thisTabControl.Controls);
        } else if (thisControl.GetType() == typeof(TabPage)) {
          TabPage thisTabPage = (TabPage)thisControl;
          _clWorker(crm, ci, thisTabPage.Controls);
        } else if (thisControl.GetType() == typeof(GroupBox)) {
          GroupBox thisGroupBox = (GroupBox)thisControl;
          _clWorker(crm, ci, thisGroupBox.Controls);
        }
        crm.ApplyResources(thisControl, thisControl.Name, ci);
      }
    }

    /// <summary>
    /// Opens the folder of the per-user config file in the shell; it is the same folder the
    /// constructor puts in AS2ISO_DATA.
    /// </summary>
    private void lblUUID_DoubleClick(object sender, EventArgs e) {
      var userConfigFilePath = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath;
      var userLocalAppDataFolder = Path.GetDirectoryName(userConfigFilePath);
      Process.Start(userLocalAppDataFolder);
    }

    /// <summary>
    /// Switches the UI language. It loads the resource set named after the code (for example "de"
    /// gives "...l10n_de"), sets the thread's formatting culture, reapplies control texts and then
    /// resets the texts that the resources would overwrite.
    /// </summary>
    private void setLanguage(string twoLetterISOLanguageName, bool write2UserConfig) {
      var settings = Properties.Settings.Default;
      rm = new ResourceManager("AirStar_ISOXML_Konverter.l10n_" + twoLetterISOLanguageName, Assembly.GetExecutingAssembly());
      // The same manager is handed to l10n, so both use one language.
      l10n.ResourceManager = rm;
      // This sets CurrentCulture, which affects number and date formatting such as file sizes;
      // CurrentUICulture is left unchanged.
      Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(twoLetterISOLanguageName);
      changeLanguage(twoLetterISOLanguageName);
      //
      lblI2ASourceInfo.Text = "";
      lblI2ATargetInfo.Text = "";
      lblA2ISourceStatus.Text = "";
      // Status labels are blanked and only refilled when a box is next marked, at the latest by
      // the five-second full check.
      lblA2ITargetStatus.Text = "";
      //
      if (twoLetterISOLanguageName.Equals("DE", StringComparison.InvariantCultureIgnoreCase)) {
        lnkInfDisclaimer.Tag = URL_DISCLAIMER_DE;
      } else {
        lnkInfDisclaimer.Tag = URL_DISCLAIMER_EN;
      }
      // The disclaimer URL and its tooltip follow the language; every code but "de" (any case)
      // gets the English one.
      toolTip.SetToolTip(lnkInfDisclaimer, lnkInfDisclaimer.Tag.ToString());
      //
      toolTip.SetToolTip(lnkInfUUID, rm.GetString("CopyUuidToClipboard"));
      //
      tabInfo.Text = "Info v" + Application.ProductVersion;
      //
      lblInfNovel.Text = appTitle + " v" + Application.ProductVersion + "\r\nCopyright© 2022 Agri Electronics GmbH";
      lnkInfUUID.Text = settings.InstallationUUID.ToString();
      //
      if (write2UserConfig) {
        // Only the in-memory setting changes here; it is written to disk by the Save in
        // Main_FormClosed or by a later Save.
        settings.UILanguage = twoLetterISOLanguageName;
      }
    }

    private void picInfFlagDE_Click(object sender, EventArgs e) {
      PictureBox pb = sender as PictureBox;
      if (pb != null) {
        // Each flag's Tag ("de" or "en") is the language code to apply, and the choice is stored
        // for later runs.
        setLanguage(pb.Tag.ToString(), true);
      }
    }

    private void picInfFlagUK_Click(object sender, EventArgs e) {
      PictureBox pb = sender as PictureBox;
      if (pb != null) {
        // Same as the German flag, using this picture's "en" Tag.
        setLanguage(pb.Tag.ToString(), true);
      }
    }
  }  // end class
}  // end namespace
