using System;
using System.Windows.Forms;

namespace AirStar_ISOXML_Konverter {
  /// <summary>
  /// Lets the user pick a folder, starting at InputPath; the choice is in ResultPath.
  /// </summary>
  class FolderPicker {
    public string InputPath { get; set; }
    public string ResultPath { get; private set; }

    /// <summary>
    /// Returns true when a folder was chosen, false when the dialog was cancelled.
    /// </summary>
    public bool? ShowDialog(IntPtr owner, bool throwOnError) {
      using (var dlg = new FolderBrowserDialog()) {
        dlg.SelectedPath = InputPath ?? "";
        if (dlg.ShowDialog(Control.FromHandle(owner)) != DialogResult.OK) {
          return false;
        }
        ResultPath = dlg.SelectedPath;
        return true;
      }
    }
  }
}
