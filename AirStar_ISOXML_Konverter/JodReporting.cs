/*
 * Sets up the debug reporting library at startup and sends a usage report once per calendar week.
 * Init works out the current year-week and compares it with the one stored in settings. If the
 * week has changed and any conversions were counted, it sends a report, clears the entries and
 * resets the weekly counters; otherwise it only sends pending entries. It then stores the current
 * week and saves the settings.
 */
namespace AirStar_ISOXML_Konverter {
    using System;
    using System.Globalization;

    using AirStar_ISOXML_Konverter.Properties;

    static class JodReporting {
      private static int _currentYearNWeek;

      public static void Init (string appTitle, string appVersion, string installationUUID, string jsonFilePath) {
        Settings settings = Settings.Default;

        DebugLibrary.DebugLib.Init(jsonFilePath, settings.TrackerUrl, "MOB", "Windows?");
        DebugLibrary.DebugLib.InitCommonEntryValues(appTitle, appVersion, installationUUID);

        CultureInfo cultureInfoDE = new CultureInfo("de-DE");
        // Encodes year and week as year*100+week, so week 5 of 2024 gives 202405. The FirstDay
        // rule puts 1 January in week 1, and the time is read once, so the year part always
        // matches the week.
        DateTime now = DateTime.Now;
        _currentYearNWeek = now.Year * 100 + cultureInfoDE.Calendar.GetWeekOfYear(now, CalendarWeekRule.FirstDay, DayOfWeek.Monday);

        if (settings.UsageYearNWeek != _currentYearNWeek) {
          // A week with no conversions in either direction produces no report.
          if (settings.UsageA2ICount > 0 || settings.UsageI2ACount > 0) {
            // Get current culture
            string culture = System.Globalization.CultureInfo.CurrentCulture.ToString();
            // The reported week is the stored one that the counts belong to, and each direction is
            // shown as lifetime/weekly.
            string payload = "UUID: " + settings.InstallationUUID + ", Culture: " + culture + ", YearNWeek: " + settings.UsageYearNWeek + ", " + "IsoXml2AirStar: "
                + settings.UsageI2ACountLifetime + "/" + settings.UsageI2ACount + ", " + "AirStar2IsoXml: "
                + settings.UsageA2ICountLifetime + "/" + settings.UsageA2ICount;
            DebugLibrary.DebugLib.AddNewEntry("Weekly Report", payload);
            DebugLibrary.DebugLib.SendNewEntries();
            DebugLibrary.DebugLib.CleanEntries();

            // Only the weekly counters restart; lifetime totals keep growing.
            settings.UsageA2ICount = 0;
            settings.UsageI2ACount = 0;
          } else {
            DebugLibrary.DebugLib.SendNewEntries();
          }

        } else {
          DebugLibrary.DebugLib.SendNewEntries();
        }

        // This is written on every run, so the next report fires only after the week changes
        // again.
        settings.UsageYearNWeek = _currentYearNWeek;

        settings.Save();
      }
    }
}
