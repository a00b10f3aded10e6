/*
 * Runs as background work that adds a site connection for each link in
 * PublishedLinks.SharePointLinks that isn't already in the shared AppSiteConnections set. Each
 * link becomes a container URI through General.BuildContainerUri. Its AbsoluteUri serves as both
 * the connection's URL and its name.
 */
using System;
using System.ComponentModel;
using MMSharePointConnector;
using MMSharePointConnector.SiteConnections;
using O365Comm.Connectors;
using O365Comm.Utilities;
using Localization = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Utilities
{
    public class SPHiveWorker : SPAIBackGroundWorker
    {
        public SPHiveWorker()
        {
            _logOperationDescription = "Retrieving SP Connections from Hive";
        }

        protected override void doWork(BackgroundWorker worker = null, DoWorkEventArgs e = null)
        {
            checkForExistingSharePointLinks();
        }

        private void checkForExistingSharePointLinks()
        {
            // Declared outside the loop so the log can name the link that was being processed when
            // an exception stopped the loop.
            string siteURL = "";
            try
            {
                foreach (string link in PublishedLinks.SharePointLinks)
                {
                    siteURL = link;
                    Uri mossUri = General.BuildContainerUri(siteURL);

                    // The check and the add both use the normalized AbsoluteUri, so two links that
                    // build the same URI add only one connection.
                    if (!AppSiteConnections.Connections.ContainsSiteConnectionUrl(mossUri.AbsoluteUri, true))
                    {
                        AppSiteConnections.Connections.AddSiteConnection(mossUri.AbsoluteUri, mossUri.AbsoluteUri, true);
                    }
                }
            }
            catch (Exception ex)
            {
                // The first failure ends the loop, so links after the failing one are not added;
                // connections added before it remain.
                Logging.LogException(ex, "Error reading MOSS sites.  Last attempted site url = " + siteURL);
                UIMessaging.ShowErrorMsg(Localization.ErrMsg_ReadingMOSSSites + "  " + ex.Message);
            }
        }
    }
}
