/*
 * Request body root: the issue fields go under a "fields" property.
 */
namespace DebugLibrary.Logfile.Data
{
    public class PostWrapper
    {
        public JiraEntry fields { get; set; }
    }
}
