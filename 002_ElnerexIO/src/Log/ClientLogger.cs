using System;

namespace Elnerex.IO.Log
{
    /// <summary>
    /// An ILogger that hands its entries to ClientLogManager.LogWriter under one type, for callers
    /// (e.g. the grid reader and writer factories) that take an ILogger.
    /// </summary>
    public class ClientLogger : ILogger
    {
        private readonly string m_type;

        public ClientLogger(string type)
        {
            m_type = type;
        }

        public void LogError(string entry, string description = null)
        {
            ClientLogManager.LogWriter?.Log(LogLevel.Error, m_type, () => LogFormatter.LogWithDescription(LogLevel.Error, entry, m_type, description));
        }

        public void LogInfo(string entry, string description = null)
        {
            ClientLogManager.LogWriter?.Log(LogLevel.Info, m_type, () => LogFormatter.LogWithDescription(LogLevel.Info, entry, m_type, description));
        }

        public void LogException(Exception e, string description = null)
        {
            LogError($"{e.GetType().Name}: {e.Message}", description ?? e.StackTrace);
        }
    }
}
