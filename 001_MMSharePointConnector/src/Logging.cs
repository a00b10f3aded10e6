using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Elnerex.UI.Controls;
using Win32Forms = System.Windows.Forms;

namespace MMSharePointConnector
{
    /// <summary>Wrapper around .NET Debug class that adds MindManager specifics and necessary
    /// access control for our various users.</summary>
    public sealed class Logging
    {
        public const string TWSSPrefix = "TWSS:";

        private const string logFileName = "MMSharepointConnector.log";
        private const string pathDelim = "\\";
        private const string SPConnMsgPrefix = "SPAI Message:  ";
        private const string ExceptionMsgPrefix = "Exception Message:  ";
        private const string StackTracePrefix = "Stack Trace:";
        /// <summary>
        /// Two line breaks separate the message, exception text and stack trace sections within one
        /// log entry.
        /// </summary>
        private const string LogSpacing = "\r\n\r\n";
        private const string EnteringMethodPrefix = "Entering Method: ";
        private const string ExitingMethodPrefix = "Exiting Method: ";

        /// <summary>
        /// Starts true so the one-argument Initialize runs; set false when the log file cannot be
        /// opened, after which every log call does nothing.
        /// </summary>
        private static bool sLogActive = true;
        private static string sPath = null;
        private static TextWriter sWriter = null;

        #region Global Logging Methods

        /// <summary>The directory where the log is written.</summary>
        public static string Path
        {
            get { return sPath; }
        }

        /// <summary>Initialize logging into the SP Connector log file located in the SPAI UserData directory.</summary>
        public static bool Initialize()
        {
            bool result = true;
            sLogActive = true;
            try
            {
                // Any failure while resolving the logging directory reports false and leaves
                // logging as it was.
                result = Initialize(MMUtils.GetPath(MMUtils.SPAIDirectory.Logging, false));
            }
            catch
            {
                result = false;
            }
            return result;
        }

        /// <summary>Initialize logging into the log file in the given directory.</summary>
        /// <param name="logFileDirPath">Directory where the log file is stored.</param>
        public static bool Initialize(string logFileDirPath)
        {
            bool status = true;
            if (sLogActive)
            {
                // sPath holds the directory here and the full file path after the append below.
                sPath = logFileDirPath;
                try
                {
                    // Create directory if necessary.
                    if (!Directory.Exists(sPath))
                    {
                        Directory.CreateDirectory(sPath);
                    }

                    // sPath now names the file itself, despite the Path property's summary.
                    sPath += pathDelim + logFileName;

                    // get creation time of file:
                    DateTime creationDate = File.GetCreationTime(sPath);

                    // compare to current time:
                    TimeSpan sinceCreation = DateTime.Now - creationDate;

                    // purge any older then seven days:
                    if (sinceCreation.Days > 7)
                    {
                        // A missing file reports an early creation time, which still gives a
                        // positive span; File.Delete does nothing when the file is absent.
                        File.Delete(sPath);
                    }

                    // Open file if exists, otherwise create it.
                    FileStream file = null;

                    // FileMode.Append starts writing at the end, so new entries follow the
                    // existing content of the file.
                    if (File.Exists(sPath))
                        file = File.Open(sPath, FileMode.Append, FileAccess.Write);
                    else
                        file = File.Create(sPath);

                    // Synchronized wraps the writer so calls from several threads do not
                    // interleave within one line.
                    sWriter = TextWriter.Synchronized(new StreamWriter(file));

                    if (sWriter != null)
                    {
                        sLogActive = true;
                    }
                    else
                    {
                        // Failed to create log so turn off logging
                        sLogActive = false;
                    }
                }
                catch (Exception ex)
                {
                    status = false;
                    // Failure turns logging off so that later Log calls do nothing instead of
                    // throwing.
                    UIMessaging.ShowErrorMsg("Error initializing MindManager for SharePoint logging. " + ex.Message);
                    sLogActive = false;
                }
            }
            return status;
        }

        public static void Shutdown()
        {
            try
            {
                if (sWriter != null)
                {
                    try
                    {
                        sWriter.Flush();
                        sWriter.Close();
                    }
                    finally
                    {
                        // Dispose and null run even if Flush or Close throws, so a later
                        // Initialize can open a new writer.
                        sWriter.Dispose();
                        sWriter = null;
                    }
                }
            }
            catch { }
        }

        /// <summary>Equivalent to CurrMap.LogPrint.</summary>
        /// <param name="message">Text to be put in log.</param>
        public static void LogVerbose(string message)
        {
            Log(message);
        }

        public static void Log(string message)
        {
            if (sLogActive && sWriter != null)
            {
                // Each file entry is "<UTC time> <base64>", which Decode reverses; the debug
                // output below is plain text.
                sWriter.WriteLine(Encode(message));
                // Flushing every line keeps the file complete if the process ends without
                // Shutdown.
                sWriter.Flush();

                // write message to debug window
                // first add timestamp at the beginning of the message
                DateTime curTime = DateTime.Now;
                curTime = curTime.ToUniversalTime();
                Utils.DebugWriteLine(curTime.ToString() + " " + message);
            }
        }

        // Converts the message into base64 of its unicode bytes.
        // This method will prepend a standard date time format and within the output text the message will be encoded.
        public static string Encode(string src)
        {
            return $"{DateTime.Now.ToUniversalTime()} {Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(src))}";
        }

        // Decodes an encoded message.
        public static string Decode(string encodedSrc)
        {
            string ret = encodedSrc;
            // The timestamp itself holds spaces, but base64 never does, so the last space always
            // splits the timestamp from the payload.
            int lastSpaceIndex = encodedSrc?.LastIndexOf(' ') ?? -1;
            // Null or text with no space is returned unchanged; text after the last space that is
            // not valid base64 throws FormatException.
            if (lastSpaceIndex > 0)
            {
                var decoded = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(encodedSrc.Substring(lastSpaceIndex + 1)));
                ret = $"{encodedSrc.Substring(0, lastSpaceIndex)} {decoded}";
            }
            return ret;
        }

        public static void LogAssert(bool check, string message)
        {
            if (sLogActive)
            {
                if (!check)
                {
                    Log(message);
                }
            }
        }

        /// <summary>Error handling method.  Used instead of System.Diagnostics.Debug.WriteLine
        /// to allow the class to perform extra processing.  Currently, a message is logged.</summary>
        /// <param name="message">Text to be put in log.</param>
        public static void LogError(string message)
        {
            if (sLogActive)
            {
                Log(message);
            }
        }

        /// <summary>Error handling method.  Used instead of System.Diagnostics.Debug.WriteLine
        /// to allow the class to perform extra processing.  Currently, the exception is logged.</summary>
        /// <param name="sysex">Exception to be put in log.</param>
        public static void LogException(Exception sysex)
        {
            LogException(sysex, "");
        }

        public static void LogException(Exception sysex, string message)
        {
            try
            {
                if (sLogActive)
                {
                    StringBuilder log = new StringBuilder();
                    // Throws if message is null; the catch then shows a message box instead of
                    // logging.
                    if (message.Length > 0)
                    {
                        log.Append(SPConnMsgPrefix);
                        log.Append(message);
                        log.Append(LogSpacing);
                    }
                    log.Append(ExceptionMsgPrefix);
                    log.Append(sysex.Message);
                    log.Append(LogSpacing);
                    log.Append(StackTracePrefix);
                    log.Append(LogSpacing);
                    log.Append(sysex.StackTrace);

                    Log(log.ToString());
                }
            }
            catch (Exception ex)
            {
                // Shown as a message box because the log itself has failed.
                MessageBox.Show("Unable to log exception.  " + ex.Message, (string)null, Win32Forms.MessageBoxButtons.OK, Win32Forms.MessageBoxIcon.None);
            }
        }
        #endregion // end of Global Logging Methods

        #region MindManager specific methods

        public static void EnteringMethod()
        {
            EnteringMethod("");
        }

        public static void EnteringMethod(string message)
        {
            try
            {
                if (!sLogActive || sWriter == null)
                {
                    return;
                }

                // Determine the calling method
                System.Reflection.MethodBase methodInfo = new System.Diagnostics.StackTrace().GetFrame(2).GetMethod();

                if (message.Length > 0)
                {
                    Log(EnteringMethodPrefix + methodInfo.DeclaringType.Name + "." + methodInfo.Name + " [" + message + "]");
                }
                else
                {
                    Log(EnteringMethodPrefix + methodInfo.DeclaringType.Name + "." + methodInfo.Name);
                }
            }
            catch (Exception ex)
            {
                LogException(ex, "Error in pExitingMethod");
            }

        }


        public static void ExitingMethod()
        {
            pExitingMethod("");
        }

        public static bool ExitingMethod(bool result)
        {
            pExitingMethod(result.ToString());
            return result;
        }

        public static bool ExitingMethod(bool result, string message)
        {
            // Logs, for example, "True [saved]" and returns result so callers can write return
            // Logging.ExitingMethod(ok, "...").
            pExitingMethod(result + " [" + message + "]");
            return result;
        }

        public static void ExitingMethod(string message)
        {
            pExitingMethod(message);
        }

        private static void pExitingMethod(string message)
        {
            try
            {
                if (!sLogActive || sWriter == null)
                {
                    return;
                }


                // Determine the calling method
                System.Reflection.MethodBase methodInfo = new System.Diagnostics.StackTrace().GetFrame(2).GetMethod();

                if (message.Length > 0)
                {
                    Log(ExitingMethodPrefix + methodInfo.DeclaringType.Name + "." + methodInfo.Name + " [" + message + "]");
                }
                else
                {
                    Log(ExitingMethodPrefix + methodInfo.DeclaringType.Name + "." + methodInfo.Name);
                }
            }
            catch (Exception ex)
            {
                LogException(ex, "Error in pExitingMethod");
            }
        }
        #endregion // end of MindManager specific methods

        [Conditional("DEBUG")]
        private static void debugWriteLine(string lineOutput)
        {
            Utils.DebugWriteLine(lineOutput);
        }

    }
}
