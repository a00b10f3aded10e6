using System;

namespace Elnerex.IO.Log
{
    /// <summary>
    /// Builds the one-line text of a log entry: time, level, type, entry and, when given, the
    /// description, e.g. "2024-05-01 10:00:00.000 [Error] REST: entry (description)".
    /// </summary>
    public static class LogFormatter
    {
        public static string LogWithType(LogLevel level, string entry, string type)
        {
            return $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{level}] {type}: {entry}";
        }

        public static string LogWithDescription(LogLevel level, string entry, string type, string description)
        {
            var text = LogWithType(level, entry, type);
            return string.IsNullOrEmpty(description) ? text : $"{text} ({description})";
        }
    }
}
