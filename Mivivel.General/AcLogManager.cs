using System;
using log4net;

namespace Mivivel.General
{
    /// <summary>
    /// Hands out the log4net logger of a class; the appenders are configured by the program.
    /// </summary>
    public static class AcLogManager
    {
        public static ILog GetLogger(Type type)
        {
            return LogManager.GetLogger(type);
        }
    }
}
