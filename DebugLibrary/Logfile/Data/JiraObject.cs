/*
 * Named object used for the issue type, and a list of them for components; Create builds a
 * one-element list.
 */
using System.Collections.Generic;

namespace DebugLibrary.Logfile.Data
{
    public class JiraObject
    {
        public string name { get; set; }
    }
    public class JiraObjectList : List<JiraObject>
    {
        public static JiraObjectList Create(string txt)
        {
            return new JiraObjectList { new JiraObject { name = txt } };
        }
    }
}
