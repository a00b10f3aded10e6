/*
 * Queues SharePoint item creation for a MindManager topic and, optionally, its subtopic tree, then
 * runs the queued items one after another. AddToSendQueue walks the tree. addItemCreationToQueue
 * turns each topic into an SPItemUpdater in Create mode that shares the queue's error collection.
 * startExecution then runs everything queued through executeQueueCommands.
 */
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
using System;
using System.Collections.Generic;
using SP = O365Comm.Connectors;

namespace MMSharePointConnector.Commands
{
    public class SPAddQueue : SPCommandQueue
    {
        #region Constructors

        public SPAddQueue(string key, 
                          string reporterKeyPath,
                          ref CommandErrors errors)
            : base(reporterKeyPath, ref errors)
        {
            _logCmdNamd = "ITEMRET";
            _key = key;
            _operation = CommandErrors.SPOperation.RetrieveItems;
            _commandName = Resources.Operation_SendingTopicsToSP;

            _serialExecution = true;
            _disposeOnSerialEndExecution = false;
        }

        /// <summary>
        /// Business topics queue nothing, and their subtopics are not visited. For any other topic,
        /// the topic itself is queued first and then each unselected subtopic is recursed into. A
        /// selected subtopic is skipped together with its whole branch. Example: A with children B
        /// (selected) and C queues A and C, and never B or B's children.
        /// </summary>
        public void AddToSendQueue(Topic topic, bool includeSubTopics, O365Comm.Connectors.List targetList, List<SPFieldMapping> fieldMappings = null)
        {
            if (!MMTopic.IsBusinessTopic(topic))
            {
                Utils.DebugWriteLine("ADDTOSEND " + MMTopic.GetTopicTitle(topic) + " is a non bus topic");
                addItemCreationToQueue(topic, targetList, fieldMappings);
                if (includeSubTopics)
                {
                    ITopics subTopics = topic.SubTopics;
                    foreach (Topic subTopic in subTopics)
                    {
                        if (!subTopic.IsSelected)
                        {
                            AddToSendQueue(subTopic, includeSubTopics, targetList, fieldMappings);
                        }
                    }
                }
            }
        }

        #endregion

        #region private methods

        private void addItemCreationToQueue(Topic aTopic, O365Comm.Connectors.List targetList, List<SPFieldMapping> fieldMappings)
        {
            addItemCreationToQueue(MMUtils.GetMapIdentifierFromTopic(aTopic), aTopic.Guid, MMTopic.GetTopicTitle(aTopic), targetList, fieldMappings);
        }

        private void addItemCreationToQueue(string mapIdentifier, string topicGuid, string topicName, O365Comm.Connectors.List targetList, List<SPFieldMapping> fieldMappings)
        {
            // The key is built with the UpdateItem operation even though the updater creates an
            // item, and it is passed in as the updater's key.
            string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topicGuid, CommandErrors.SPOperation.UpdateItem);

            Utils.DebugWriteLine("Adding topic " + qualifiedKey + " to updatequeue for SP ITEM CREATION");
            Logging.Log("Creating item updater");
            // fieldMappings may be null, since AddToSendQueue defaults it to null, and it is
            // handed to the updater unchanged.
            SPItemUpdater spItemUpdater = new SPItemUpdater(mapIdentifier, topicGuid, qualifiedKey, topicName, targetList, 
                                                            SPItemUpdater.ExecutionMode.Create, _errors) { FieldMappings = fieldMappings };
            Logging.Log("Adding item updater '" + spItemUpdater.Key + "' to command queue");
            this.addToCommandQueue(spItemUpdater);
        }

        protected override bool startExecution()
        {
            base.startExecution();
            bool isBusy = false;
            try
            {
                // Busy is reported as true once executeQueueCommands returns, whatever the base
                // startExecution returned. An exception turns it false after the exception is
                // recorded as an Unknown error.
                isBusy = true;

                executeQueueCommands();
            }
            catch (Exception exc)
            {
                isBusy = false;
                this.handleError(CommandErrors.ErrorCode.Unknown, exc.Message, null);
            }
            return isBusy;
        }

        #endregion
    }
}
