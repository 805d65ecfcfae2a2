using System.Drawing;

namespace AirStar_ISOXML_Konverter.Properties {
  /// <summary>
  /// The flag images of the Info tab. The original art is missing: these are plain placeholders
  /// that show the language code.
  /// </summary>
  internal static class Resources {
    internal static Bitmap FLAG_UK {
      get { return Placeholder("EN"); }
    }

    internal static Bitmap FLAG_GERMANY {
      get { return Placeholder("DE"); }
    }

    private static Bitmap Placeholder(string code) {
      var bitmap = new Bitmap(32, 20);
      using (var g = Graphics.FromImage(bitmap)) {
        g.Clear(Color.LightGray);
        g.DrawRectangle(Pens.Gray, 0, 0, 31, 19);
        g.DrawString(code, SystemFonts.DefaultFont, Brushes.Black, 5, 3);
      }
      return bitmap;
    }
  }
}
