using System;
using System.Diagnostics;

namespace Elnerex.IO.Log
{
    /// <summary>
    /// Entry point of client logging. LogWriter is the process-wide sink; it starts as a writer to
    /// System.Diagnostics.Trace and may be replaced (or set to null to log nothing).
    /// </summary>
    public static class ClientLogManager
    {
        public static IClientLogWriter LogWriter { get; set; } = new TraceLogWriter();

        /// <summary>
        /// Logs an exception at error level under the given type, naming where it was caught.
        /// </summary>
        public static void LogExceptionAsError(Exception e, string type, string source)
        {
            LogWriter?.Log(LogLevel.Error, type, () => LogFormatter.LogWithDescription(LogLevel.Error, $"{source}: {e?.GetType().Name}: {e?.Message}", type, e?.StackTrace));
        }

        /// <summary>
        /// Writes entries up to MaxLevel to Trace.
        /// </summary>
        public class TraceLogWriter : IClientLogWriter
        {
            public LogLevel MaxLevel { get; set; } = LogLevel.Info;

            public void Log(LogLevel level, string type, Func<string> buildEntry)
            {
                if (level <= MaxLevel)
                {
                    Trace.WriteLine(buildEntry());
                }
            }

            public void LogException(Exception e, LogLevel level)
            {
                Log(level, "Exception", () => LogFormatter.LogWithDescription(level, $"{e.GetType().Name}: {e.Message}", "Exception", e.StackTrace));
            }
        }
    }
}
