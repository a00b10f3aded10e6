/*
 * Relays activity messages to whatever subscribes to its events, timing keyed activities between
 * an add and a later update. AddMessage can record a start time for a key; UpdateMessage then
 * reports the start, end and elapsed time for that key to MessageUpdated subscribers. Keys are
 * joined into hierarchical paths with a shared delimiter, and GetReporterKey hands out numeric
 * keys.
 */
using System;
using System.Collections.Generic;

namespace MMSharePointConnector
{
    /// <summary>
    /// This class acts as a generic timed activity reporter
    /// and manages a collection of reporters to activity
    /// consumers
    /// </summary>
    public class NestedActivityReporter : INestedActivityReporter
    {
        #region :::::::::::::: Delegate Definitions ::::::::::::::::::

        public delegate void MessageAddedHandler(string parentKeyPath, string key, string message,
            ReporterMessageType messageType, DateTime timeStamp, bool timed);
        public delegate void MessageRemovedHandler(string key);
        public delegate void MessageUpdatedHandler(string parentKeyPath, string key, string message,
            ReporterMessageType messageType, DateTime start, DateTime end, TimeSpan duration, bool append);

        #endregion

        #region :::::::::::::: Private Members :::::::::::::::::::::::

        #region :::::::::::::: Static Members ::::::::::::::::::::::::

        /// <summary>
        /// Shared by every instance and changeable through KeyPathDelimeter, so a change alters how
        /// all later AppendKey paths are formed.
        /// </summary>
        private static string __keyDelim = "~";
        /// <summary>
        /// Static, so numbering is shared across all reporters: the first GetReporterKey call in
        /// the process returns "1", the next "2", whichever instance makes it.
        /// </summary>
        private static int _reporterKeyCounter = 0;

        #endregion

        #region :::::::::::::: Local Members ::::::::::::::::::::::::

        /// <summary>
        /// Start times per key, written by AddMessage and read by UpdateMessage. Entries use the
        /// bare key, not the parent path, so two activities with the same key share one entry and
        /// the latest AddMessage wins.
        /// </summary>
        private SortedDictionary<string, DateTime> _startTimes = new SortedDictionary<string, DateTime>();
        private bool _prependTimeStamp = false;

        #endregion

        #endregion

        #region :::::::::::::: Properties :::::::::::::::::::::::::::::

        #region :::::::::::::: Static Properties :::::::::::::::::::::

        public static string KeyPathDelimeter
        {
            get { return __keyDelim; }
            set { __keyDelim = value; }
        }

        #endregion

        #endregion

        #region :::::::::::::: Events :::::::::::::::::::::::::::::::::

        public event MessageAddedHandler MessageAdded;
        public event MessageUpdatedHandler MessageUpdated;
        public event MessageRemovedHandler MessageRemoved;

        #endregion

        #region :::::::::::::: Methods ::::::::::::::::::::::::::::::::

        public void AddMessage(string parentKeyPath, string key, string message,
            ReporterMessageType messageType, bool startTimed)
        {
            DateTime timeStamp = DateTime.Now;

            if (startTimed)
                _startTimes[key] = timeStamp;

            if (_prependTimeStamp)
                message = prependDatetime(message);

            // With no subscribers the message is simply dropped; nothing is queued for later
            // handlers.
            if (MessageAdded != null)
                MessageAdded(parentKeyPath, key, message, messageType, timeStamp, startTimed);
        }

        public void UpdateMessage(string parentKey, string key, string message,
            ReporterMessageType messageType, bool endTimed, bool append)
        {
            DateTime startTime = DateTime.MinValue;
            Utils.SetDateToNull(ref startTime);
            DateTime now = DateTime.Now;

            string timeStamp = string.Empty;

            TimeSpan duration = new TimeSpan(0);
            // The duration stays zero, and the start keeps the value produced by
            // Utils.SetDateToNull, unless endTimed is set and a start was recorded for this key.
            // Example: started at 10:00:00 and updated at 10:00:05 gives a five-second duration.
            if (endTimed && _startTimes.ContainsKey(key))
            {
                startTime = _startTimes[key];
                duration = now.Subtract(startTime);
            }

            message = message + " " + timeStamp;


            if (MessageUpdated != null)
                MessageUpdated(parentKey, key, message, messageType, startTime, now, duration, append);
        }

        public void RemoveMessage(string key)
        {
            if (MessageRemoved != null)
                MessageRemoved(key);
        }

        public string GetReporterKey()
        {
            _reporterKeyCounter++;
            return _reporterKeyCounter.ToString();
        }
        #endregion

        #region :::::::::::::: Static Methods :::::::::::::::::::::::::
        /// <summary>
        /// A blank parent yields the child key alone; otherwise, with the default delimiter, parent
        /// "3" and child "7" become "3~7".
        /// </summary>
        public static string AppendKey(string parentKeyPath, string childKey)
        {
            if (Utils.IsBlank(parentKeyPath))
                return childKey;

            return parentKeyPath + __keyDelim + childKey;
        }
        #endregion

        #region :::::::::::::: Local Utility Methods :::::::::::::::::

        private string prependDatetime(string message)
        {
            try
            {
                DateTime now = DateTime.Now;
                // Components are not zero-padded, so 9:05:03 becomes "9:5:3 " in front of the
                // message.
                return now.Hour.ToString() + ":" + now.Minute.ToString() + ":" + now.Second.ToString() + " " + message;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
                return message;
            }
        }

        #endregion
    }
}
