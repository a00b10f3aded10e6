/*
 * Holds the state of one refresh run: the sync definition, target topic, groupings and flags, plus
 * three topic tables keyed by string. Assigning OriginalTopicSet starts the run by replacing the
 * refreshed table with an empty one and copying every original entry into the orphaned table. Each
 * TopicRefreshed call then moves one key from orphaned to refreshed, so at the end the orphaned
 * table holds the topics that were never refreshed. OriginalTopicSet must be set before
 * TopicRefreshed is called, because the other two tables stay null until then.
 */
using System;
using System.Collections;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.Data
{
    [Serializable()]
    public class MMRefreshContext
    {
        private SyncDefinition _syncDef;
        private Topic _targetTopic;
        private Hashtable _originalTopicSet;
        private Hashtable _refreshedTopicSet;
        private Hashtable _orphanedTopicSet;
        private bool _isImport;
        private bool _collapseTopics;
        private GroupingSet _syncGroupings;
        private bool _contentSearchFoundItems;

        public bool ContentSearchFoundItems
        {
            get { return _contentSearchFoundItems; }
            set { _contentSearchFoundItems = value; }
        }

        public GroupingSet SyncGroupings
        {
            get { return _syncGroupings; }
            set { _syncGroupings = value; }
        }

        public SyncDefinition SyncDef
        {
            get { return _syncDef; }
            set { _syncDef = value; }
        }

        public Topic TargetTopic
        {
            get { return _targetTopic; }
            set { _targetTopic = value; }
        }

        public bool IsImport
        {
            get { return _isImport; }
            set { _isImport = value; }
        }

        public bool CollapseTopics
        {
            get { return _collapseTopics; }
            set { _collapseTopics = value; }
        }

        public Hashtable OriginalTopicSet
        {
            get { return _originalTopicSet; }
            set
            {
                // A null value fails at the Hashtable copy, after the original and refreshed
                // tables have already been replaced.
                _originalTopicSet = value;
                _refreshedTopicSet = new Hashtable();
                //since they are (at least for now) cloned, we need to be tricky here
                _orphanedTopicSet = new Hashtable(value);
            }
        }

        public Hashtable RefreshedTopicSet
        {
            get { return _refreshedTopicSet; }
        }

        public Hashtable OrphanedTopicSet
        {
            get { return _orphanedTopicSet; }
        }


        /// <summary>
        /// Keys missing from the orphaned table are ignored, whether they were never in the
        /// original set or were already refreshed, so calling this twice for the same key has no
        /// further effect.
        /// </summary>
        public void TopicRefreshed(string key)
        {
            if (_orphanedTopicSet.ContainsKey(key))
            {
                _refreshedTopicSet[key] = _orphanedTopicSet[key];
                _orphanedTopicSet.Remove(key);
            }
        }
    }
}
