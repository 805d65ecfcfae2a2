/*
 * Turns on visual styles and GDI-based text rendering before any window exists, then runs Main.
 */
using System;
using System.Windows.Forms;

namespace AirStar_ISOXML_Konverter {
  static class Program {
    [STAThread]
    static void Main() {
      Application.EnableVisualStyles();
      Application.SetCompatibleTextRenderingDefault(false);
      Application.Run(new Main());
    }
  }
}
