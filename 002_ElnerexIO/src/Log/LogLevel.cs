namespace Elnerex.IO.Log
{
    /// <summary>
    /// Severity of a log entry; a writer drops entries above its own level.
    /// </summary>
    public enum LogLevel
    {
        Error,
        Info,
        Debug,
    }
}
