/*
 * Finds a MindManager topic by GUID across all topics of a document and hands it, together with
 * the stored parameters, to a callback. Exceptions go to ErrorHandling.HandleException, and any
 * topic found is released through ComUtilities.Release.
 */
using Elnerex;
using System;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
    public class MMTopicUpdate
    {
        public delegate void TopicCallback(Topic aTopic, object[] parms);

        private TopicCallback _topicCallback;
        private object[] _parms;

        private string _topicGUID = "";

        public MMTopicUpdate(string topicGUID, TopicCallback aTopicCallback, object[] parms)
        {
            _topicGUID = topicGUID;
            _topicCallback = aTopicCallback;
            _parms = parms;
        }

        public void Execute(IDocument doc)
        {
            Topic mmTopic = null;           

            try
            {
                // A cast failure, or any exception thrown by the callback, is caught below.
                mmTopic = (Topic)doc.Range(MmRange.mmRangeAllTopics, true).FindByGuid(_topicGUID);
                _topicCallback(mmTopic, _parms);

            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex);
            }
            finally
            {
                // Release runs in finally even if the callback throws, so the callback must not
                // keep the topic after it returns.
                if (mmTopic != null)
                {
                    ComUtilities.Release(mmTopic);
                }
            }
        }
    }
}
