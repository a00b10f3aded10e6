/*
 * Tests the connection to one SharePoint site as an asynchronous command and records the result in
 * the application's site connection history. The constructor wires the site to the sub-reporter
 * and builds the SharePoint context. CommandExecutionAsync runs the test and updates the
 * last-attempt and last-success dates.
 */
using O365 = O365Comm.Connectors;
using MMSharePointConnector.Data;
using System;

namespace MMSharePointConnector.Commands
{
    public class SPConnectorCommand : SPCommand
    {
        #region Private

        O365.Site _spSite = null;

        #endregion Pirvate

        public O365.Site Site
        {
            get { return _spSite; }
        }

        #region Constructors

        public SPConnectorCommand(O365.Site site, string reporterKeyPath, ref CommandErrors errors) : base(reporterKeyPath, ref errors)
        {
            _logCmdNamd = "SPCONN";
            _spSite = site;

            // The site reports through the sub-reporter only when one exists; otherwise its
            // reporter is left as it was.
            if (_twssSubReporter != null)
                _spSite.ActivityReporter = _twssSubReporter;
            _spContext = new SharePointContext(site);
            _commandName = Utils.StringFormat(Properties.Resources.Operation_TestConnection, _spSite.DisplayName);
            _operation = CommandErrors.SPOperation.TestConnection;
            m_asyncExecution = true;
        }

        protected override async System.Threading.Tasks.Task<bool> CommandExecutionAsync()
        {
            var result = false;
            // Captured before the test, so the attempt date and, on success, the success date
            // carry the same timestamp.
            var connectionAttemptDate = DateTime.Now;
            try
            {
                Elnerex.IO.Utilities.RestSyncronizationContext.SetSynchronizationContext();

                reportMessage("testconnection", "Calling Site.TestConnectionAsync", true);
                result = await _spSite.TestConnectionAsync(CancellationToken, Utils.ParentWindow);
                var siteUriString = SPUtils.GetSiteUriString(_spSite);
                SiteConnections.AppSiteConnections.UpdateLastAttemptDate(siteUriString, connectionAttemptDate);
                if (result)
                    SiteConnections.AppSiteConnections.UpdateLastSuccessDate(siteUriString, connectionAttemptDate);
            }
            catch(OperationCanceledException)
            {
                // Cancellation is rethrown without recording an attempt date, unlike the other
                // failures below.
                throw;
            }
            catch (Exception ex)
            {
                SiteConnections.AppSiteConnections.UpdateLastAttemptDate(SPUtils.GetSiteUriString(_spSite), connectionAttemptDate);
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
                result = false;
            }
            return result;
        }
        #endregion Constructors
    }
}
