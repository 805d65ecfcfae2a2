using System.Reflection;

namespace Mivivel.General
{
    /// <summary>
    /// Version information of an assembly, as written into the files a converter creates.
    /// </summary>
    public class AssemblyInfo
    {
        private readonly Assembly m_assembly;

        public AssemblyInfo(Assembly assembly)
        {
            m_assembly = assembly;
        }

        /// <summary>
        /// The assembly version, e.g. "1.2.0.0".
        /// </summary>
        public string Version
        {
            get { return m_assembly.GetName().Version.ToString(); }
        }
    }
}
