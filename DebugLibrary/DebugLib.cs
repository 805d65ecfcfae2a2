/*
 * Keeps an error log of entries in a JSON file and files them as issues through a tracker's REST
 * endpoint. Settings live in static fields whose properties supply defaults while unset. Entries
 * loads the log lazily through LogEntries on first use, and Init drops the loaded list.
 * AddNewEntry appends and saves, SendNewEntries posts each unsent entry through SendToJira, which
 * marks accepted ones as sent and saves, and CleanEntries removes those. The request's credentials
 * come from AlterCred, and its environment text from the WMI operating system version.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Authentication;
using DebugLibrary.Logfile;
using DebugLibrary.Logfile.Data;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Management;

namespace DebugLibrary
{
    public class DebugLib
    {
        const SslProtocols _Tls11 = SslProtocols.Tls11;
        const SecurityProtocolType Tls11 = SecurityProtocolType.Tls11;
        const SslProtocols _Tls12 = SslProtocols.Tls12;
        const SecurityProtocolType Tls12 = SecurityProtocolType.Tls12;

        private static string logfilePath;
        private static string logfileTitle;
        private static string jiraUrl;
        private static string jiraProjectName;
        private static string environment;
        private static LogEntries logEntries;

        public static string LogfilePath { get => logfilePath ?? Directory.GetCurrentDirectory(); set => logfilePath = value; }
        public static string LogfileTitle { get => logfileTitle ?? "Errorlog.json"; set => logfileTitle = value; }
        /// <summary>
        /// A non-empty value gets a trailing slash, so ".../issue" becomes ".../issue/"; null or
        /// empty is stored as is, and null then falls back to the default.
        /// </summary>
        public static string JiraUrl { get => jiraUrl ?? "https://tracker.example/rest/api/2/issue/"; set { jiraUrl = value; if (!string.IsNullOrEmpty(value) && value[value.Length - 1] != '/') jiraUrl += "/"; } }
        public static string JiraProjectName { get => jiraProjectName ?? "MOB"; set => jiraProjectName = value; }
        public static string Environment { get => environment ?? "Windows"; set => environment = value; }
        /// <summary>
        /// The loader is built from the raw fields, not the properties, so with nothing set
        /// LogEntries applies its own defaults of the current directory and Errorlog.json.
        /// </summary>
        public static LogEntryList Entries { get => logEntries == null ? (logEntries = new LogEntries(logfilePath, logfileTitle)).Entries : logEntries.Entries; }
        /// <summary>
        /// Needs Entries to have been read since the last Init, because logEntries is null until
        /// then.
        /// </summary>
        public static void WriteLog() { logEntries.Write(); }

        private static string productName;
        private static string productVersion;
        private static string customerNumber;

        /// <summary>
        /// Points the log at a JSON file, creating its folder, and sets the tracker; an empty url
        /// keeps the default. The entries are loaded again from the new file on their next use.
        /// </summary>
        public static void Init(string jsonFilePath, string url, string project, string environment)
        {
            // The path must contain a folder part; CreateDirectory returns the folder whether or
            // not it already existed, and its full path becomes the log folder.
            LogfilePath = Directory.CreateDirectory(Path.GetDirectoryName(jsonFilePath)).FullName;
            LogfileTitle = Path.GetFileName(jsonFilePath);
            if (!string.IsNullOrEmpty(url))
                JiraUrl = url;
            JiraProjectName = project;
            Environment = environment;
            logEntries = null;
        }

        /// <summary>
        /// Product, version and customer that every new entry carries.
        /// </summary>
        public static void InitCommonEntryValues(string product, string version, string customer)
        {
            productName = product;
            productVersion = version;
            customerNumber = customer;
        }

        /// <summary>
        /// Adds a new, unsent entry and writes the log.
        /// </summary>
        public static void AddNewEntry(string title, string text)
        {
            Entries.Add(new LogEntry
            {
                Datum = DateTime.Now,
                Fehlerbezeichnung = title,
                Logdaten = text,
                Produktname = productName,
                Version = productVersion,
                Kundennummer = customerNumber,
            });
            WriteLog();
        }

        /// <summary>
        /// Sends every entry not sent yet; one the tracker does not take is marked as not sent and
        /// stays in the log for the next try.
        /// </summary>
        public static void SendNewEntries()
        {
            // Both Neu and NichtVersendet entries pass the filter, and the selection is copied
            // into a list before any entry is sent.
            foreach (var entry in Entries.Where(e => e.Status != Bearbeitungsstatus.Versendet).ToList())
            {
                // SendToJira returns a JiraIssue only when the tracker accepted the entry; an
                // error text or an exception counts as failure.
                if (!(SendToJira(entry) is JiraIssue))
                {
                    entry.Status = Bearbeitungsstatus.NichtVersendet;
                    WriteLog();
                }
            }
        }

        /// <summary>
        /// Removes the sent entries from the log.
        /// </summary>
        public static void CleanEntries()
        {
            Entries.RemoveAll(e => e.Status == Bearbeitungsstatus.Versendet);
            WriteLog();
        }

        public static object SendToJira(LogEntry entry)
        {
            // These process-wide settings are applied before each request: Expect: 100-continue
            // and TLS 1.2 only.
            System.Net.ServicePointManager.Expect100Continue = true;
            System.Net.ServicePointManager.SecurityProtocol = Tls12;
            var jira = new JiraEntry()
            {
                project = new JiraProject { key = JiraProjectName },
                issuetype = new JiraObject { name = "Bug" },
                components = JiraObjectList.Create("keine"),
                summary = "Produkt: " + entry.Produktname + ", Kunde: " + entry.Kundennummer + ", Fehler: " + entry.Fehlerbezeichnung,
            };
            // With a WMI version, environment is the registry product name followed by that
            // version; otherwise it is the .NET OS version string with a trailing asterisk.
            string osVer = GetOsVer();
            if (!string.IsNullOrEmpty(osVer))
            {
                jira.environment = string.Join(" ", Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductName", "").ToString(), osVer);
            }
            else
            {
                jira.environment = System.Environment.OSVersion.ToString() + "*";
            }
            jira.description = entry.Logdaten;
            if (jira.description == null)
                jira.description = "ohne Beschreibung";
            jira.Kundennummer = entry.Kundennummer;
            jira.Versionsnummer = entry.Version;
            jira.Fehlerdatum = entry.Datum;

            var wrap = new PostWrapper
            {
                fields = jira,
            };

            // "zz" writes the offset hours with two digits and "00" is literal, so an offset of +2
            // hours is written as +0200.
            var jSerializer = new JsonConverter[] { new IsoDateTimeConverter() { DateTimeFormat = "yyyy-MM-ddTHH:mm:ss.fffzz00" } };
            string post = JsonConvert.SerializeObject(wrap, jSerializer);

            HttpWebRequest request = WebRequest.Create(JiraUrl) as HttpWebRequest;
            request.Headers.Add("Authorization", "Basic " + GetEncodedCredentials());
            request.Method = "POST";
            byte[] bytes = System.Text.Encoding.UTF8.GetBytes(post);
            request.ContentLength = bytes.Length;
            request.ContentType = "application/json";
            request.UserAgent = "curl/7.36.0";
            // A WebException while writing the body is swallowed, and the code still goes on to
            // ask for the response.
            try
            {
                Stream dataStream = request.GetRequestStream();
                dataStream.Write(bytes, 0, bytes.Length);
                dataStream.Close();
            }
            catch (WebException)
            {
            }
            HttpWebResponse httpResponse = null;
            try
            {
                httpResponse = request.GetResponse() as HttpWebResponse;
            }
            catch (WebException we)
            {
                // An HTTP error status still carries its response, so the error body is read
                // below; with no response httpResponse stays null, the read throws, and that
                // exception is returned.
                httpResponse = we.Response as HttpWebResponse;
            }
            // ret starts as the text Fehler, becomes the response body, and only for status codes
            // below 300 becomes the parsed JiraIssue; any exception replaces it.
            object ret = "Fehler";
            try
            {
                // The body is taken from a single Read of at most 1000 bytes.
                bytes = new byte[1000];
                Stream response = httpResponse.GetResponseStream();
                var r = response.Read(bytes, 0, bytes.Length);
                response.Close();
                ret = System.Text.Encoding.UTF8.GetString(bytes, 0, r);
                if (httpResponse is HttpWebResponse && httpResponse.StatusCode < HttpStatusCode.MultipleChoices)
                {
                    ret = Newtonsoft.Json.JsonConvert.DeserializeObject<JiraIssue>((string)ret);
                    // The entry is marked and saved here, before the caller sees the result.
                    entry.Status = Bearbeitungsstatus.Versendet;
                    WriteLog();
                }
            }
            catch (Exception e)
            {
                ret = e;
            }
            return ret;
        }
        private static string GetEncodedCredentials()
        {
            string aUser = "bugreporter@tracker.example";
            string aPw = "<JIRA_API_TOKEN>";
            // These values are defaults that AlterCred overwrites when its file supplies lines.
            AlterCred.GetAlterCredentials(ref aUser, ref aPw);
            // The Basic scheme form: "user:password" in UTF-8, then Base64.
            string mergedCredentials = string.Format("{0}:{1}", aUser, aPw);
            var byteCredentials = System.Text.Encoding.UTF8.GetBytes(mergedCredentials);
            return Convert.ToBase64String(byteCredentials);
        }
        /// <summary>
        /// Returns the first instance of the WMI class, or null when it has none.
        /// </summary>
        private static ManagementObject GetMngObj(string className)
        {
            var wmi_class = new ManagementClass(className);
            foreach (var o in wmi_class.GetInstances())
            {
                var mo = o as ManagementObject;
                if (mo != null)
                    return mo;
            }
            return null;
        }
        /// <summary>
        /// Any WMI failure or missing instance gives an empty string, which SendToJira treats as
        /// the cue for its fallback environment text.
        /// </summary>
        public static string GetOsVer()
        {
            try
            {
                ManagementObject osInfo = GetMngObj("Win32_OperatingSystem");
                if (osInfo == null)
                {
                    return string.Empty;
                }

                return osInfo["Version"] as string;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }
    }
}
