using System;

namespace Elnerex.IO.Log {
    public interface ILogger {
        /// <summary>
        /// The description is optional and defaults to null.
        /// </summary>
        void LogError(string entry, string description = null);
        void LogInfo(string entry, string description = null);
        void LogException(Exception e, string description = null);
    }
}
