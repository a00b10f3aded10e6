using System;
using O365Comm.Connectors;
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;
using System.Threading.Tasks;

namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// This class retrieves the list meta data from a SharePoint Site.  A  <see cref="SPConnectorCommand"/> is used to 
    /// get connect to the specified site, after which the lists, site members and groups are retrieved.
    /// </summary>
    public class SPListsRetriever : SPCommand
    {
        private Site _spSite;
        private SPConnectorCommand _spConnector;
        private bool _includeSubSites;

        /// <summary>
        /// This is the constructor for the SPListRetriever command class.
        /// </summary>
        /// <param name="spSite">The SharePoint site whose lists are to be retrieved.</param>
        public SPListsRetriever(Site spSite)
        {
            _logCmdNamd = "LISTRET";
            _spSite = spSite;
            if (_twssSubReporter != null)
                _spSite.ActivityReporter = _twssSubReporter;
            _spContext = new SharePointContext(_spSite);
            _commandName = Utils.StringFormat(Resources.Operation_GetSiteLists, _spSite.DisplayName);
            _operation = CommandErrors.SPOperation.GetLists;
        }

        /// <summary>
        /// This property contains the SharePoint site whose lists are to be retrieved.
        /// </summary>
        public Site Site => _spSite;

        /// <summary>
        /// Indicates whether lists in subsites should be retrieved.
        /// </summary>
        public bool IncludeSubSites
        {
            get { return _includeSubSites; }
            set { _includeSubSites = value; }
        }

        /// <summary>
        /// This method should be called immediately after the constructor.  This method initiates an internal SPConnectCommand  
        /// whose ExecutionFinished method (OnSpConnectorExecutionFinished) retrieves the lists, site members and groups from the
        /// specified site.
        /// </summary>
        protected override bool startExecution()
        {
            try
            {
                base.startExecution();

                string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);

                _spConnector = new SPConnectorCommand(_spSite, reporterKeyPath, ref _errors);
                _spConnector.ExecutionFinished += OnSpConnectorExecutionFinished;

                Utils.DebugWriteLine("TSTCONN - in SPlistretriever.  Callling spConnector.execute");
                return _spConnector.Execute();
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
                return false;
            }
        }

        protected override async Task<bool> CommandExecutionAsync()
        {
            bool result = true;
            var exMessage = string.Empty;
            var operation = CommandErrors.SPOperation.GetLists;
            try
            {
                // Lists, members and groups are read in that order. Each step runs only if the
                // previous one succeeded, and operation records the step that failed for the error
                // report.
                result = await _spSite.GetListsAsync(CancellationToken);
                if (!result) return result;

                operation = CommandErrors.SPOperation.GetMembers;

                result = await _spSite.GetMembersFromSiteCollectionAsync(CancellationToken);
                if (!result) return result;

                operation = CommandErrors.SPOperation.GetGroups;

                result = await _spSite.GetGroupsAsync(CancellationToken);
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown to the base; setting result to true keeps the finally
                // block from also reporting it as an error.
                result = true;
                throw;
            }
            catch (Exception ex)
            {
                exMessage = ex.Message;
                // Keeping the message lets the finally block report it under the step that was
                // running when the exception occurred.
                throw;
            }
            finally
            {
                // This reports both a false return and a non-cancellation exception, tagged with
                // the step that was in progress.
                if (!result)
                    handleError(operation, CommandErrors.ErrorCode.Unknown,
                        exMessage, _spContext);
            }
            return result;
        }

        protected override void dispose()
        {
            try
            {
                base.dispose();
                _spConnector?.Dispose();
                _spConnector = null;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error disposing Lists Retriever");
            }
        }

        private void OnSpConnectorExecutionFinished(object sender)
        {
            try
            {
                // The handler is detached first so it runs once per connection attempt.
                _spConnector.ExecutionFinished -= OnSpConnectorExecutionFinished;
                if (_spConnector.Cancelled)
                {
                    endExecution(CommandResult.Cancelled);
                }
                else
                {
                    if (!_spConnector.Success)
                    {
                        handleError(Resources.ErrMsgDetails_UnableToConnect);
                    }
                    else
                    {
                        // List, member and group retrieval starts only after the site connection
                        // succeeded.
                        StartAsyncExecution();
                    }
                }
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
            }
        }
    }
}
