using System.Resources;

namespace AirStar_ISOXML_Konverter {
  /// <summary>
  /// The texts of the messages in the UI language; Main.setLanguage sets the resource set
  /// (l10n_de or l10n_en).
  /// </summary>
  static class l10n {
    public static ResourceManager ResourceManager { get; set; }

    public static string GetString(string name) {
      return ResourceManager.GetString(name);
    }
  }
}
