/*
 * Reply to a created issue: its id, key and resource link.
 */
namespace DebugLibrary.Logfile.Data
{
    public class JiraIssue
    {
        public string id { get; set; }
        public string key { get; set; }
        public string self { get; set; }
    }
}
