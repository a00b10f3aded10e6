using System;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
    public partial class MMTopic
    {
        /// <summary>
        /// Runs the action on the topic in one undoable map transaction; the topic is found again by
        /// its GUID in the transaction's document. False when the transaction could not run.
        /// </summary>
        internal static bool PerformTopicTransaction(Topic aTopic, Action<Topic, object> action, object parms, string caption)
        {
            string topicGuid = aTopic.Guid;
            return TransactionManager.Instance.PerformTransaction(MMUtils.GetMapIdentifierFromTopic(aTopic), document =>
            {
                using (var topic = ComUtilities.CreateComObjectWrapper(MMUtils.FindTopicByGuid(document, topicGuid)))
                {
                    if (topic.IsValid)
                        action(topic.Item, parms);
                }
            }, caption, true).Success;
        }
    }
}
