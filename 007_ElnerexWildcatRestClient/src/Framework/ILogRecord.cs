namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// A log line built in a fluent style (see LogRecord).
    /// </summary>
    internal interface ILogRecord
    {
        ILogRecord Initialize(string message);
        ILogRecord Append(string name, object value, bool addDelimeter = true);
        ILogRecord Append(string item, bool addDelimeter = true);
        void LogInfo();
        void LogDebugData();
        void LogError();
    }
}
