/*
 * Reports connector activity to the host application's feedback manager as custom add-in events.
 * SendEvent turns the action into a fixed event text and, for query results only, builds a label
 * from the sync definition's object types. It then sends the event either through a per-document
 * feedback manager or through the application-wide one. Any failure along the way is swallowed, so
 * reporting feedback never interrupts the caller.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using O365Comm.Connectors;
using System.Collections.Generic;
using List = O365Comm.Connectors.List;

namespace MMSharePointConnector.MMHelpers
{
    internal static class FeedbackManagerWrapper
    {
        /// <summary>
        /// Sends one custom event in the add-in category with a value of 0. syncDef is read only
        /// for QueryFailed, QueryRefreshed and QuerySucceded; for the other actions the label stays
        /// empty.
        /// </summary>
        internal static void SendEvent(Document document,
            EmjFeedbackAction action,
            SyncDefinition syncDef = null)
        {
            // The empty catch below discards every exception from building or sending the event,
            // so a feedback problem never reaches the calling code.
            try
            {
                string actionTxt = ActionToString(action);
                string feedbackLabel = string.Empty;
                if(action == EmjFeedbackAction.QueryFailed
                    || action == EmjFeedbackAction.QueryRefreshed
                    || action == EmjFeedbackAction.QuerySucceded)
                {
                    feedbackLabel = GetFeedbackLabel(syncDef);
                }
                
                // A document routes the event through that document's own feedback manager, which
                // is released right after use. Without a document, the application-level manager
                // sends the event instead.
                if (document != null)
                {
                    var docFeedbackMgr = MMAppContext.Instance.FeedbackManager
                        .GetDocumentManager(document);
                    docFeedbackMgr.SendCustomEvent(
                        MmFeedbackCategories.MmFeedbackCategoryAddIns,
                        actionTxt,
                        feedbackLabel,
                        0);
                    ComUtilities.Release(docFeedbackMgr);
                }
                else
                {
                    MMAppContext.Instance.FeedbackManager.SendCustomEvent(
                          MmFeedbackCategories.MmFeedbackCategoryAddIns,
                          actionTxt,
                          feedbackLabel,
                          0);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Joins the sync definition's object types with ", ", so two types named A and B give "A,
        /// B". A null definition gives an empty label.
        /// </summary>
        private static string GetFeedbackLabel(SyncDefinition syncDef)
        {
            var feedbackLabel = string.Empty;
            if(syncDef != null)
            {
               feedbackLabel = string.Join(", ", syncDef.ObjectTypes);
            }
            return feedbackLabel;
        }
        /// <summary>
        /// Maps each action to the fixed event text sent as the event action. QuerySelected gets
        /// text here but never a label from SendEvent, and any action not listed yields an empty
        /// string.
        /// </summary>
        private static string ActionToString(EmjFeedbackAction action)
        {
            var actionTxt = string.Empty;
            switch (action)
            {
                case EmjFeedbackAction.QueryFailed: actionTxt = "SP query - failed"; break;
                case EmjFeedbackAction.QueryRefreshed: actionTxt = "SP query - refreshed"; break;
                case EmjFeedbackAction.QuerySelected: actionTxt = "SP query - selected"; break;
                case EmjFeedbackAction.QuerySucceded: actionTxt = "SP query - succeeded"; break;
                case EmjFeedbackAction.SendToFailed: actionTxt = "SP linker send to - failed"; break;
                case EmjFeedbackAction.SendToSelected: actionTxt = "SP linker send to - selected"; break;
                case EmjFeedbackAction.SendToSucceded: actionTxt = "SP linker send to - succeeded"; break;
            }
            return actionTxt;
        }
    }
}
