/*
 * Connects a NestedActivityReporter to the reporter form. The constructor subscribes to the
 * reporter's added, updated and removed events, and each handler forwards to a method that updates
 * the form's tree view. A call arriving on a thread other than the form's is queued onto the form
 * thread with BeginInvoke and returns without waiting; on the form thread, the form method is
 * called directly. A null form, including one cleared through ReporterUI, turns every forward into
 * a no-op.
 */
using System;
using System.Threading;
using MMSharePointConnector.UI_Components;

namespace MMSharePointConnector
{
    public class NestedReporterUIController
    {
        public NestedReporterUIController(NestedActivityReporter nestedReporter, frmAddInReporter frmReporter)
        {

            _frmReporter            = frmReporter;
            _reporterContext        = SynchronizationContext.Current;
            _nestedReporter         = nestedReporter;
            
            _nestedReporter.MessageAdded    += new NestedActivityReporter.MessageAddedHandler(nestedActivityReporter_MessageAdded);
            _nestedReporter.MessageRemoved  += new NestedActivityReporter.MessageRemovedHandler(nestedActivityReporter_MessageRemoved);
            _nestedReporter.MessageUpdated  += new NestedActivityReporter.MessageUpdatedHandler(nestedActivityReporter_MessageUpdated);
        }

        public void AddMessageToTreeView(string parentKey, string key, string message, ReporterMessageType messageType, DateTime timeStamp)
        {
            if (_frmReporter != null)
            {
                if (_frmReporter.InvokeRequired)
                {
                    // Arguments are packed in the exact order of the form method's parameters,
                    // because BeginInvoke passes the array positionally.
                    object[] pList = { parentKey, key, message, messageType, timeStamp };
                    _frmReporter.BeginInvoke(_frmReporter.AddMessage, pList);
                }
                else
                {
                    _frmReporter.AddMessage(parentKey, key, message, messageType, timeStamp);
                }
            }
        }

        public void UpdateMessageInTreeView(string parentKey, string key, string message, ReporterMessageType messageType,  DateTime start, DateTime end, TimeSpan duration, bool append)
        {
            if (_frmReporter != null)
            {
                if (_frmReporter.InvokeRequired)
                {
                    object[] pList = { parentKey, key, message, messageType, start, end, duration, append };
                    _frmReporter.BeginInvoke(_frmReporter.UpdateMessage, pList);
                }
                else
                {
                    _frmReporter.UpdateMessage(parentKey, key, message, messageType, start, end, duration, append);
                }
            }
        }

        public void RemoveMessageFromTreeView(string key)
        {
            if (_frmReporter != null)
            {
                if (_frmReporter.InvokeRequired)
                {
                    object[] pList = { key };
                    _frmReporter.BeginInvoke(_frmReporter.RemoveMessage, pList);
                }
                else
                {
                    _frmReporter.RemoveMessage(key);
                }
            }
        }

        /// <summary>
        /// Assigning a new form redirects later messages; messages already queued with BeginInvoke
        /// still go to the earlier form.
        /// </summary>
        public frmAddInReporter ReporterUI { get { return _frmReporter; } set { _frmReporter = value; } }

        /// <summary>
        /// The startTimed flag is not forwarded; the form receives only the keys, text, type and
        /// timestamp.
        /// </summary>
        private void nestedActivityReporter_MessageAdded(string parentKey, string key, string message, ReporterMessageType messageType, DateTime timeStamp, bool startTimed)
        {
            AddMessageToTreeView(parentKey, key, message, messageType, timeStamp);
        }

        private void nestedActivityReporter_MessageUpdated(string parentKey, string key, string message, ReporterMessageType messageType, DateTime start, DateTime end, TimeSpan duration, bool append)
        {
            UpdateMessageInTreeView(parentKey, key, message, messageType, start, end, duration, append);
        }

        private void nestedActivityReporter_MessageRemoved(string key)
        {
            RemoveMessageFromTreeView(key);
        }

        private frmAddInReporter _frmReporter;
        private System.Threading.SynchronizationContext _reporterContext;

        private NestedActivityReporter _nestedReporter;
        
    }
}
