/*
 * Names feedback steps for queries and send-to: selection, success and failure, plus refresh for
 * queries.
 */
using MMSharePointConnector.Data;

namespace MMSharePointConnector.MMHelpers
{
    internal enum EmjFeedbackAction
    {
        QuerySelected,
        QuerySucceded,
        QueryFailed,
        QueryRefreshed,
        SendToSelected,
        SendToSucceded,
        SendToFailed
    }
}
