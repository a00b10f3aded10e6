using System;

namespace Elnerex.IO.Log
{
    /// <summary>
    /// The process-wide log sink that ClientLogManager hands entries to. The text is built by a
    /// callback, so nothing is formatted for an entry the writer drops.
    /// </summary>
    public interface IClientLogWriter
    {
        void Log(LogLevel level, string type, Func<string> buildEntry);

        void LogException(Exception e, LogLevel level);
    }
}
