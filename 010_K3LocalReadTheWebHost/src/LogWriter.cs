using System;
using System.IO;

namespace K3LocalReadTheWebHost
{
    /// <summary>
    /// Appends timestamped lines to K3LocalReadTheWebHost.log in the temp folder.
    /// </summary>
    internal sealed class LogWriter
    {
        /// <summary>
        /// Ordered from the most detailed to OFF, so a level logs itself and everything above it.
        /// </summary>
        public enum LogEventType
        {
            DEBUG,
            VERBOSE,
            INFO,
            ERROR,
            EXCEPTION,
            OFF
        }

        private static readonly object _lock = new object();

        public static LogWriter Instance { get; } = new LogWriter();

        public string LogFileName { get; } = Path.Combine(Path.GetTempPath(), "K3LocalReadTheWebHost.log");

        private LogWriter() { }

        public void WriteToLog(LogEventType eventType, string format, params object[] list)
        {
            string message = list == null || list.Length == 0 ? format : string.Format(format, list);
            lock (_lock)
            {
                File.AppendAllText(LogFileName, string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", DateTime.Now, eventType, message, Environment.NewLine));
            }
        }
    }
}
