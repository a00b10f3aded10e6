using System;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// Where the library and the add-ins report errors; the description is optional.
    /// </summary>
    public interface ILogger
    {
        void LogError(string entry, string description = null);
        void LogInfo(string entry, string description = null);
        void LogException(Exception e, string description = null);
    }
}
