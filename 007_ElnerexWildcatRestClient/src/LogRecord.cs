/*
 * Builds a log line step by step through chained calls and sends it to one writer shared by all
 * records, falling back to Trace output when no writer has been set. Initialize must run first
 * because it creates the buffer the other methods use.
 */
using System.Diagnostics;
using System.Text;

namespace Elnerex.Wildcat.RestClient
{
    internal class LogRecord : ILogRecord
    {
        private StringBuilder _message;
        /// <summary>
        /// Static, so setting LogWriter once redirects every LogRecord in the process.
        /// </summary>
        private static ILogWriter _logWriter;

        public static ILogWriter LogWriter
        {
            set { _logWriter = value; }
        }

        public ILogRecord Initialize(string message)
        {
            _message = new StringBuilder(message);
            return this;
        }

        public ILogRecord Append(string name, object value, bool addDelimeter = true)
        {
            // With the delimiter, Append("code", 5) adds ", code = 5"; without it, it adds " code
            // = 5".
            if (addDelimeter)
            {
                _message.Append(",");
            }
            _message.Append(" " + name + " = " + value);
            return this;
        }

        public ILogRecord Append(string item, bool addDelimeter = true)
        {
            if (addDelimeter)
            {
                _message.Append(", " + item);
            }
            else
            {
                _message.Append(" " + item);
            }
            return this;
        }

        /// <summary>
        /// Each Log method sends the text to one place only: the writer if one is set, otherwise
        /// Trace.
        /// </summary>
        public void LogInfo()
        {
            string message = _message.ToString();
            if (_logWriter != null)
            {
                _logWriter.LogInfo(message);
                return;
            }
            Trace.WriteLine(message);
        }

        public void LogDebugData()
        {
            string message = _message.ToString();
            if (_logWriter != null)
            {
                _logWriter.LogDebugData(message);
                return;
            }
            Trace.WriteLine(message);
        }

        public void LogError()
        {
            string message = _message.ToString();
            if (_logWriter != null)
            {
                _logWriter.LogError(message);
                return;
            }
            Trace.WriteLine(message);
        }
    }
}
