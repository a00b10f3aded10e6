using System;
using System.IO;
using log4net;
using log4net.Config;

namespace MindManagerViewer.Log
{
    /// <summary>
    /// Holds the log4net configuration file of the add-in. Setting it configures log4net from
    /// that file when the file exists; without it the messages go nowhere.
    /// </summary>
    public static class Log4netLogger
    {
        private static FileInfo _configurationFileInfo;

        public static FileInfo configurationFileInfo
        {
            get { return _configurationFileInfo; }
            set
            {
                _configurationFileInfo = value;
                if (value != null && value.Exists)
                {
                    XmlConfigurator.ConfigureAndWatch(LogManager.GetRepository(typeof(Logger).Assembly), value);
                }
            }
        }
    }

    /// <summary>
    /// The add-in's log, written through log4net.
    /// </summary>
    public static class Logger
    {
        private static readonly ILog _log = LogManager.GetLogger(typeof(Logger));

        public static void Info(string message)
        {
            _log.Info(message);
        }

        public static void Warning(string message)
        {
            _log.Warn(message);
        }

        public static void Error(string message, Exception e)
        {
            _log.Error(message, e);
        }
    }
}
