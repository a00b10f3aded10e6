using System;
using O365Comm.Connectors;

namespace MMSharePointConnector.ErrorsAndReporting
{
    /// <summary>
    /// Hands O365Comm's activity (the "TWSS" messages) on to two callbacks: one for activity, one for errors.
    /// DraraVan's connectors (the older commands) take it as their reporter too.
    /// </summary>
    public class SubReporter : IActivityReporter, DraraVan.Connectors.IActivityReporter, IDisposable
    {
        private Action<string> _reportActivity;
        private Action<string> _reportError;

        public SubReporter(Action<string> reportActivity, Action<string> reportError)
        {
            _reportActivity = reportActivity;
            _reportError = reportError;
        }

        public void ReportActivity(string message)
        {
            _reportActivity?.Invoke(message);
        }

        public void ReportError(string message)
        {
            _reportError?.Invoke(message);
        }

        /// <summary>After Dispose the reporter passes nothing on.</summary>
        public void Dispose()
        {
            _reportActivity = null;
            _reportError = null;
        }
    }

    /// <summary>
    /// The reporter for O365Comm objects that no command owns (site connections and their sites): their
    /// activity goes to the add-in's activity reporter under one key, or to the log file when there is none.
    /// </summary>
    public static class TWSSLogReporter
    {
        private static readonly string sReporterKey = "TWSS";

        public static SubReporter SubReporter { get; } = new SubReporter(
            message => report(message, ReporterMessageType.O365Commands),
            message => report(message, ReporterMessageType.Error));

        private static void report(string message, ReporterMessageType messageType)
        {
            NestedActivityReporter reporter = MMAppContext.Instance.AddInReporter;
            if (reporter != null)
                reporter.AddMessage(string.Empty, sReporterKey, Logging.TWSSPrefix + " " + message, messageType, false);
            else
                Logging.Log(Logging.TWSSPrefix + " " + message);
        }
    }
}
