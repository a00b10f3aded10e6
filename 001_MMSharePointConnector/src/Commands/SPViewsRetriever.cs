/*
 * Reads the views of a SharePoint list asynchronously. startExecution subscribes to the list's
 * ReadViewsCompleted event and calls ReadViews; a false return marks the command cancelled. The
 * completion handler ends the command as Successful when the list reports success and otherwise
 * calls handleError. disconnectTwss removes the handler and drops the list. dispose wraps the base
 * dispose so that its exceptions are logged instead of propagating.
 */
using System;

using DraraVan.Connectors;

using MMSharepointConnector = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Commands
{
    public class SPViewsRetriever : SPCommand
    {
        private List _spList;
        private BaseConnector.DraraVanSharePointCallback _readViewsCompleteHandler;

        public SPViewsRetriever(List spList)
        {
            _logCmdNamd = "VIEWRET";
            _spList = spList;
            // Routes list activity to the command's sub-reporter when one exists.
            if (_twssSubReporter != null) _spList.ActivityReporter = _twssSubReporter;
            _spContext = new Data.SharePointContext(_spList);
            // Kept in a field so the same delegate can be unsubscribed in disconnectTwss.
            _readViewsCompleteHandler = new BaseConnector.DraraVanSharePointCallback(_spList_ReadViewsCompleted);
            _commandName = Utils.StringFormat(MMSharepointConnector.Operation_RetrievingSPViews, _spList.DisplayName);
            _operation = CommandErrors.SPOperation.ReadViews;
        }

        public List SPList
        {
            get { return _spList; }
        }

        protected override bool startExecution()
        {
            try
            {
                base.startExecution();
                _spList.ReadViewsCompleted += _readViewsCompleteHandler;
                if (!_spList.ReadViews())
                {
                    // The request did not start, but true is still returned, so the start counts
                    // as handled.
                    _cancelled = true;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Uses the overload that passes the operation and context explicitly, then falls
                // through to return false.
                handleError(CommandErrors.SPOperation.ReadViews, CommandErrors.ErrorCode.Unknown, ex.Message, _spContext, null, true, false);
            }

            return false;
        }

        protected override void dispose()
        {
            try { base.dispose(); }
            catch (Exception ex) { Logging.LogException(ex, "Error disposing Views Retriever."); }
        }

        protected override void disconnectTwss()
        {
            if (_spList != null && _readViewsCompleteHandler != null) _spList.ReadViewsCompleted -= _readViewsCompleteHandler;

            _readViewsCompleteHandler = null;
            _spList = null;
        }

        private void _spList_ReadViewsCompleted(object sender)
        {
            // Events whose sender is not a List are ignored, and the command is not ended by them.
            if (!(sender is List)) return;            
            
            List list = sender as List;
            if (!list.Success)
            {
                handleError(CommandErrors.ErrorCode.Unknown, "", null, true, false);
                return;
            }

            // The only path on which this command ends as Successful.
            endExecution(CommandResult.Successful);
        }
    }
}
