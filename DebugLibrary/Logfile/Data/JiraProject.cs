/*
 * Project reference sent in an issue, identified by its key.
 */
namespace DebugLibrary.Logfile.Data
{
    public class JiraProject
    {
        public string key { get; set; }
    }
}
