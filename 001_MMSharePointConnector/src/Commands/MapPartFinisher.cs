/*
 * Closes out a map part refresh. It turns the outcome into a CommandResult, tidies the 'No
 * Matches' placeholder, and writes the final variation and refresh properties onto the map part
 * topic. The outcome either comes from an SPSynchronizer or is passed in directly. startExecution
 * drives the run: it checks the target topic, handles the placeholder on success, records the
 * outcome in _result and calls wrapUpTopic. wrapUpTopic sets the topic properties with that
 * topic's events switched off, reports completion and saves the error log.
 */
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using O365 = O365Comm.Connectors;
using System;
using System.Linq;

namespace MMSharePointConnector.Commands
{
    public class MapPartFinisher : SPCommand
    {
        #region Private

        /// <summary>
        /// Context of the refresh being finished. Its TargetTopic becomes _spaiMapPart, and its
        /// ContentSearchFoundItems flag decides whether a 'No Matches' topic may be added.
        /// </summary>
        MMRefreshContext        _refreshContext   = null;
        Topic                   _spaiMapPart      = null;
        /// <summary>
        /// Defaults to Failed, so a constructor that throws before the outcome is assigned leaves
        /// the run ending as a failure.
        /// </summary>
        CommandResult           _finalResult      = CommandResult.Failed;

        #endregion Private

        #region Constructors

        /// <summary>
        /// Derives the outcome from the synchronizer's state. Any exception here, such as a null
        /// refresh context, goes to handleError instead of escaping the constructor, and leaves
        /// _spaiMapPart null.
        /// </summary>
        public MapPartFinisher(SPSynchronizer spSynchronizer, MMRefreshContext refreshContext, string reporterKeyPath, ref CommandErrors errors) : base(reporterKeyPath, ref errors)
        {
            try
            {
                _logCmdNamd = "MPFIN";
                _refreshContext = refreshContext;
                _finalResult = getResult(spSynchronizer);
                _spaiMapPart = refreshContext.TargetTopic;
                _operation = CommandErrors.SPOperation.UpdateMapPartTopics;
            }
            catch (Exception ex)
            {
                handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + ex.Message);
            }
        }

        /// <summary>
        /// Same set-up as the synchronizer constructor, for callers that already know the outcome.
        /// </summary>
        public MapPartFinisher(CommandResult finalResult, MMRefreshContext refreshContext, string reporterKeyPath, ref CommandErrors errors) : base(reporterKeyPath, ref errors)
        {
            try
            {
                _logCmdNamd = "MPFIN";
                _refreshContext = refreshContext;
                _finalResult = finalResult;
                _spaiMapPart = refreshContext.TargetTopic;
                _operation = CommandErrors.SPOperation.UpdateMapPartTopics;
            }
            catch (Exception ex)
            {
                handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + ex.Message);
            }
        }

        #endregion Constructors

        #region Private / protected methods

        protected override bool startExecution()
        {
            bool result = true;
            try
            {
                // The base call's value is what this method returns, unless a later step throws.
                result = base.startExecution();

                reportMessage("Executing topic updater");

                reportMessage("getbump", "Finding map Part", true);

                // Without a target topic there is nothing to wrap up, but endExecution below still
                // runs with the recorded outcome.
                if (_spaiMapPart == null)
                {
                    reportMessage("Unable to find SPAI Map Part!", ReporterMessageType.Warning);
                    updateMessage("getbump", "Finding map Part - Unsuccessful", true);
                }
                else
                {
                    if (_finalResult == CommandResult.Failed)
                    {
                        reportMessage("Ending execution for Map Part Finished.  SPSynchronizer is null or has has a fatal error", ReporterMessageType.Error);
                    }
                    else if (_finalResult == CommandResult.Cancelled)
                    {
                        reportDetailsMsg("Item retriever was cancelled.  Ending execution of Finished with status of cancelled.");
                    }
                    else if (_finalResult == CommandResult.Successful)
                    {
                        // The placeholder is cleared first, so an entry from an earlier refresh
                        // does not survive a successful one; checkForNoMatches may add a fresh
                        // one.
                        reportMessage("Removing the 'No Matches' entry.");
                        MMUtils.RemoveNoMatchesTopic(_spaiMapPart);

                        reportDetailsMsg("Ending Finished with status of Successful.");

                        reportMessage("Checking for No Matches");
                        // Example: the content search found 0 items and the map part holds no
                        // SharePoint topics, so 'No Matches' is added back.
                        if (!_refreshContext.ContentSearchFoundItems)
                            checkForNoMatches();
                    }

                    reportMessage("Calling wrap up topic");
                    // Wrap-up reads the recorded result (the Cancel variation, the completion report).
                    _result = _finalResult;
                    wrapUpTopic();
                }
                endExecution(_finalResult);
            }
            catch (Exception ex)
            {
                handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + ex.Message);
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Failed takes precedence: a null synchronizer, or one that is both cancelled and fatally
        /// errored, yields Failed.
        /// </summary>
        private CommandResult getResult(SPSynchronizer spSync)
        {
            CommandResult result = CommandResult.Failed;
            if (spSync == null || spSync.FatalError)
            {
                result = CommandResult.Failed;
            }
            else if (spSync.Cancelled)
            {
                result = CommandResult.Cancelled;
            }
            else
            {
                result = CommandResult.Successful;
            }

            return result;
        }

        /// <summary>
        /// Failures here are only logged, so they cannot stop the wrap-up that follows.
        /// </summary>
        private void checkForNoMatches()
        {
            try
            {
                if (!MMUtils.HasSPTopics(_spaiMapPart))
                {
                    MMUtils.AddNoMatchesTopic(_spaiMapPart);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error checking for / adding the 'No Matches' topic");
            }
        }

        private void wrapUpTopic()
        {
            // The guid is read before the try so the finally block can re-enable events for the
            // same topic.
            string map_part_guid = _spaiMapPart.Guid;

            // Topic events for the map part stay off while its variation and properties are
            // written. They are switched back on in finally even when a step throws.
            MMAppContext.Instance.EventHandlers.DisableTopicEvents(map_part_guid);

            try
            {
                // _cancelled feeds setFinalTopicVariation, where it takes priority over any
                // recorded errors.
                _cancelled = _result == CommandResult.Cancelled;

                reportDetailsMsg("_cancelled is " + _cancelled.ToString());

                // Protect against the 'UNABLE TO SET PROPERTY' error

                // The user may have deleted the map part topic
                if (!_spaiMapPart.IsValid)
                {
                    // if its invalid, don't try to set properties
                    reportMessage("The SPAI Map Part Topic is invalid.  It may have been deleted during the refresh."); 
                    //No need to clean up here since the refresh should have just stopped or the map part topic has been deleted anyway.
                }
                else
                {
                    reportMessage("Setting final topic properties");
                    setFinalTopicProperties();
                }

                if (_reportStartAndCompletion)
                    reportCommandCompletion(_result);

                // Writing the error log here for multiple spaimappart refreshs
                // With the current code flow, it is possible to error log entries from a 1st
                // refresh be left in the log when we continue with a new mappart refresh
                if (_errors != null && _errors.Count > 0)
                    MMUtils.SaveXMLErrorLog();  // write and clear the error log

                if (_useWaitCursor)
                {
                    System.Windows.Forms.Application.UseWaitCursor = false;
                }
            }
            catch (Exception ex)
            {
                // Failures during wrap-up are shown to the user rather than rethrown, so
                // startExecution still reaches endExecution.
                UIMessaging.ShowErrorMsg(Properties.Resources.ErrMsg_RefreshingMapPartGeneral + "  " + ex.Message);
            }
            finally
            {
                MMAppContext.Instance.EventHandlers.EnableTopicEvents(map_part_guid);
            }
        }

        /// <summary>
        /// Cancel wins over Error. With errors present, only the Error variation also stores a
        /// summary as error details.
        /// </summary>
        private void setFinalTopicVariation()
        {
            if (_cancelled)
            {
                MMHelpers.TopicVariation.SetVariation(_spaiMapPart, MMUtils.SPMapPartVariation.Cancel);
            }
            else if (_errors != null && _errors.Count > 0)
            {
                MMHelpers.TopicVariation.SetVariation(_spaiMapPart, MMUtils.SPMapPartVariation.Error);
                string errorSummary = createSPAISyncErrSummary();
                MMHelpers.MMTopic.SetErrorDetails(_spaiMapPart, errorSummary);
            }
            else
            {
                MMHelpers.TopicVariation.SetVariation(_spaiMapPart, MMUtils.SPMapPartVariation.Normal);
            }
        }

        private void setRefreshProperties()
        {
            MMHelpers.MMTopic.SetInFirstRefresh(_spaiMapPart, false);
            // DateTime.Now is local time, not UTC.
            DateTime refreshDT = DateTime.Now;
            MMHelpers.MMTopic.SetLastRefreshed(_spaiMapPart, refreshDT);
        }

        private void setFinalTopicProperties()
        {
            try
            {
                reportDetailsMsg("Calling setFinalTopicVariation");
                setFinalTopicVariation();

                reportDetailsMsg("Calling setRefreshProperties");
                // Runs only if the variation step did not throw, so a failure there also skips the
                // first-refresh flag and timestamp.
                setRefreshProperties();
            }
            catch (Exception exc)
            {
                // A document that is no longer editable gets a message about lost access. Any
                // other failure shows the exception text.
                if (!_spaiMapPart.Document.IsEditable)
                {
                    reportMessage("Error encounter in 'setFinalTopicProperties'.  The map part doc is not editable.  " + exc.Message, ReporterMessageType.Error);
                    UIMessaging.ShowErrorMsg(Utils.StringFormat("Unable to finish the refresh of the {0} map part.  You no longer have access to the map.", Utils.GetAppName()));
                }
                else
                {
                    reportMessage("Error encounter in 'setFinalTopicProperties'.  " + exc.Message, ReporterMessageType.Error);
                    UIMessaging.ShowErrorMsg(Utils.StringFormat("Unable to finish the refresh of the {0} map part. {1}", Utils.GetAppName(), exc.Message));
                }
            }
        }

        private string createSPAISyncErrSummary()
        {
            // Returns an empty string when there are no errors. Returns the general refresh
            // message if building the summary throws.
            string errorMsg = string.Empty;

            try
            {
                if (_errors != null && _errors.Count > 0)
                    errorMsg = ErrorHandling.GetErrorSummary(_errors.Items[0]);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "error creating sync error summary");
                errorMsg = MMSharePointConnector.Properties.Resources.ErrMsg_RefreshingMapPartGeneral;
            }
            return errorMsg;
        }

        #endregion Private / protected methods
    }
}
