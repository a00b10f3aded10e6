/*
 * Implements ILogWriter by mapping each public method to a log level and forwarding it, under the
 * category "REST", to the writer held in ClientLogManager.LogWriter. If that writer is null, the
 * call does nothing. The message is built inside a lambda, so formatting runs only when that
 * writer invokes it.
 */
using Elnerex.IO.Log;
namespace Elnerex.Wildcat.RestClient
{
    internal class LogWriter : ILogWriter
    {
		#region "Public methods"

		public void LogInternalError(string description)
		{
			// Internal errors are logged at Error level with a fixed entry text, and the caller's
			// text becomes the description.
			this.LogError("REST client internal error", description);
		}

		public void LogError(string entry, string description)
		{
			Log(LogLevel.Error, entry, description);
		}

		public void LogError(string entry)
		{
			Log(LogLevel.Error, entry);
		}

		public void LogInfo(string entry, string description)
		{
			Log(LogLevel.Info, entry, description);
		}

		public void LogInfo(string entry)
		{
			Log(LogLevel.Info, entry);
		}

		public void LogDebugData(string entry)
		{
			Log(LogLevel.Debug, entry);
		}
		#endregion

		#region "Private helper methods"
		private static void Log(LogLevel logLevel, string entry, string description)
		{
			// The null check lets logging be skipped quietly when no writer is configured.
			if (ClientLogManager.LogWriter != null)
			{
				ClientLogManager.LogWriter.Log(logLevel, "REST", () =>
				{
					return LogFormatter.LogWithDescription(logLevel, entry, "REST", description);
				});
			}
		}

		private static void Log(LogLevel logLevel, string entry)
		{
			if (ClientLogManager.LogWriter != null)
			{
				ClientLogManager.LogWriter.Log(logLevel, "REST", () =>
				{
					return LogFormatter.LogWithType(logLevel, entry, "REST");
				});
			}
		}
		#endregion
	}
}
