/*
 * Field set of one new tracker issue, sent inside PostWrapper.fields; lower-case names go out as
 * written, while customer number, version and error date map to numbered custom fields.
 */
using System;
using Newtonsoft.Json;

namespace DebugLibrary.Logfile.Data
{
    public class JiraEntry
    {
        public JiraProject project { get; set; }
        public string summary { get; set; }
        public string description  { get; set; }
        public JiraObject issuetype { get; set; }
        public string environment { get; set; }
        public JiraObjectList components { get; set; }
        [JsonProperty(PropertyName = "customfield_10200")]
        public string Kundennummer { get; set; }
        [JsonProperty(PropertyName = "customfield_10201")]
        public string Versionsnummer { get; set; }
        [JsonProperty(PropertyName = "customfield_10202")]
        public DateTime Fehlerdatum { get; set; }
    }
}
