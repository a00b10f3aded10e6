/*
 * Mirrors the messages of a NestedActivityReporter into the standard log. The constructor
 * subscribes to the reporter's added and updated events, and each message becomes one line tagged
 * with its full key path and message type. Errors go to the error log. Dispose unsubscribes. The
 * setting is read on every message, so switching it takes effect without creating a new reporter.
 */
using System;

namespace MMSharePointConnector
{
    /// <summary>
    /// Writes the add-in's nested activity (commands and their O365Comm messages) to the standard log file
    /// while the LogActivityToStandardLog setting is on.
    /// </summary>
    public class NestedLogReporter : IDisposable
    {
        private NestedActivityReporter _nestedReporter;

        public NestedLogReporter(NestedActivityReporter nestedReporter)
        {
            _nestedReporter = nestedReporter;
            _nestedReporter.MessageAdded += nestedReporter_MessageAdded;
            _nestedReporter.MessageUpdated += nestedReporter_MessageUpdated;
        }

        private void nestedReporter_MessageAdded(string parentKeyPath, string key, string message,
            ReporterMessageType messageType, DateTime timeStamp, bool timed)
        {
            log(parentKeyPath, key, message, messageType);
        }

        private void nestedReporter_MessageUpdated(string parentKeyPath, string key, string message,
            ReporterMessageType messageType, DateTime start, DateTime end, TimeSpan duration, bool append)
        {
            // Updates with a positive duration get the elapsed time appended, e.g. "Done" with 1.5
            // ms becomes "Done (1.5 ms)"; zero or negative durations log the message unchanged.
            log(parentKeyPath, key, duration.Ticks > 0 ? message + " (" + duration.TotalMilliseconds + " ms)" : message, messageType);
        }

        private static void log(string parentKeyPath, string key, string message, ReporterMessageType messageType)
        {
            if (!Properties.Settings.Default.LogActivityToStandardLog)
                return;
            string line = "[" + NestedActivityReporter.AppendKey(parentKeyPath, key) + "] " + messageType + ": " + message;
            if (messageType == ReporterMessageType.Error)
                Logging.LogError(line);
            else
                Logging.Log(line);
        }

        public void Dispose()
        {
            // The field is nulled after unhooking, so a second Dispose does nothing.
            if (_nestedReporter != null)
            {
                _nestedReporter.MessageAdded -= nestedReporter_MessageAdded;
                _nestedReporter.MessageUpdated -= nestedReporter_MessageUpdated;
                _nestedReporter = null;
            }
        }
    }
}
