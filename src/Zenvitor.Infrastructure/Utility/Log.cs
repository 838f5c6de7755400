using log4net;

namespace Zenvitor.Infrastructure.Utility
{
    /// <summary>
    /// This library's log, written through log4net as the rest of the suite does.
    /// </summary>
    public static class Log
    {
        private static readonly ILog Logger = LogManager.GetLogger(typeof(Log));

        public static void E(string message)
        {
            Logger.Error(message);
        }
    }
}
