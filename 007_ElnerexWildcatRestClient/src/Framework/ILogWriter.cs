namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Where the REST client's log records go (LogRecord.LogWriter); LogWriter hands them to the
    /// client log of Elnerex.IO.
    /// </summary>
    internal interface ILogWriter
    {
        void LogInternalError(string description);
        void LogError(string entry, string description);
        void LogError(string entry);
        void LogInfo(string entry, string description);
        void LogInfo(string entry);
        void LogDebugData(string entry);
    }
}
