/*
 * Deletes, or by default only marks as deleted, the topics named by the keys of a GUID table,
 * relative to one parent topic. Each key gets its own TopicDeletor, and the deletors run serially.
 * Execute starts the queue, finds the parent topic by GUID anywhere in the document and hands
 * everything to triageTopicsForDeletion. That method queues the deletors, or ends the queue at
 * once when there are none. The parent topic is a COM reference that is held until dispose or an
 * error releases it.
 */
using MMSharePointConnector.Properties;
using MMSharePointConnector.Data;
using O365Comm.Connectors;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using SP = O365Comm.Connectors;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.Commands
{
    class TopicDeleteQueue : SPCommandQueue
    {
        #region Private fields

        string _parentTopicGuid = null;
        Hashtable _spTopicGuids = null;
        SortedList<string, List<string>> _listsSynchronized = null;
        Topic _parentTopic = null;
        SyncDefinition _syncDef = null;
        bool _checkListSuccess = true;

        #endregion

        #region Public fields

        /// <summary>
        /// Defaults to true and is copied to each deletor as it is queued, so it has to be set
        /// before Execute is called.
        /// </summary>
        public bool OnlyMarkAsDeleted { get; set; } = true;

        #endregion

        #region Constructors

        public TopicDeleteQueue(SyncDefinition syncDef,
                                string parentTopicGuid,
                                Hashtable spTopicGuids, 
                                SortedList<string, List<string>> listsSynchronized,
                                bool checkListSuccess,
                                string reporterKeyPath,
                                ref CommandErrors errors) : base(reporterKeyPath, ref errors)
        {
            _serialExecution = true;
            _logCmdNamd = "TOPDELQ";
            _parentTopicGuid = parentTopicGuid;
            _spTopicGuids = spTopicGuids;
            _listsSynchronized = listsSynchronized;
            _checkListSuccess = checkListSuccess;
            _syncDef = syncDef;
        }

        #endregion

        #region Public methods

        public void Execute(IDocument doc)
        {
            try
            {
                // Start the queue. Will fail if explicitly cancelled.
                if (!startExecution()) { return; }

                // Searches all topics in the document, not only the top-level ones, for the parent
                // GUID.
                _parentTopic = (Topic)doc.Range(MmRange.mmRangeAllTopics, true).FindByGuid(_parentTopicGuid);
                triageTopicsForDeletion(doc, _parentTopic, _spTopicGuids, _listsSynchronized, _checkListSuccess);
            }
            catch (Exception exc)
            {
                handleError(Resources.ErrMsg_DeleteSPTopics + "  " + exc.Message, null);
                // On failure the parent topic's COM reference is released straight away rather
                // than waiting for dispose.
                disposeParentTopic();
            }
            finally
            {
                // Runs on success and failure alike, dropping this queue's references to the
                // caller's tables once the deletors have been queued.
                _spTopicGuids = null;
                _listsSynchronized = null;
            }
        }

        #endregion

        #region Private methods

        private void triageTopicsForDeletion(IDocument doc, Topic parentTopic, Hashtable spTopicGuids, SortedList<string, List<string>> listsSynchronized, bool checkListSuccess)
        {
            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            if (spTopicGuids != null)
            {
                // Only the keys are read; the table's values play no part here. A null table
                // queues nothing.
                foreach (string spTopicGuid in spTopicGuids.Keys)
                {
                    TopicDeletor spTopicDeletor = new TopicDeletor(_syncDef, doc, parentTopic.Guid, spTopicGuid, listsSynchronized, checkListSuccess, reporterKeyPath, ref _errors);
                    spTopicDeletor.OnlyMarkAsDeleted = this.OnlyMarkAsDeleted;
                    addToCommandQueue(spTopicDeletor);
                }
            }

            // When nothing is queued, the queue is ended as Successful directly, so a run with no
            // topics still completes.
            if (this.CommandCount > 0) { executeQueueCommands(); } else { endExecution(CommandResult.Successful); }
        }

        protected override void dispose()
        {
            base.dispose();
            disposeParentTopic();
        }

        private void disposeParentTopic()
        {
            // Nulling the field afterwards means that a dispose following the error path passes
            // null rather than the same topic a second time.
            ComUtilities.Release(_parentTopic);
            _parentTopic = null;
        }

        #endregion
    }
}
