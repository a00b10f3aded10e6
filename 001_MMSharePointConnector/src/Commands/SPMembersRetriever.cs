/*
 * Runs a two-stage asynchronous read of a SharePoint site's members and then its groups.
 * startExecution subscribes to the site's members-completed event and starts the request. A
 * successful members callback subscribes to groups-completed and starts the groups request, and
 * only a successful groups callback ends the command as Successful. An unsuccessful Success flag
 * in either callback goes to handleError, an exception there ends the command as Failed, and a
 * request that returns false marks the command cancelled. disconnectTwss unhooks both handlers and
 * drops the site, so Members returns null afterwards.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using DraraVan.Connectors;

using MMSharePointConnector.Data;
using MMSharepointConnector = MMSharePointConnector.Properties.Resources;
using MMSharePointConnector.ErrorsAndReporting;

namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// Callers read the results through Members once the command has completed.
    /// </summary>
    public class SPMembersRetriever : SPCommand
    {
        /// <summary>
        /// Event source for both stages; held until disconnectTwss sets it to null.
        /// </summary>
        private Site _spSite;
        /// <summary>
        /// Each handler is kept in a field so the very delegate that was subscribed can be removed
        /// again in disconnectTwss.
        /// </summary>
        private BaseConnector.DraraVanSharePointCallback _getMembersCompletedHandler;
        private BaseConnector.DraraVanSharePointCallback _getGroupsCompletedHandler;
        private string _siteUrl = "";

        public SPMembersRetriever(string siteUrl)
        {
            SiteUrl = siteUrl;
        }

        public SPMembersRetriever(Site spSite)
        {
            _logCmdNamd = "MEMRET";
            _spSite = spSite;
            _spContext = new SharePointContext(_spSite);
            _getMembersCompletedHandler = new BaseConnector.DraraVanSharePointCallback(_spSite_GetMembersCompleted);
            _getGroupsCompletedHandler = new BaseConnector.DraraVanSharePointCallback(_spSite_GetGroupsCompleted);
            _commandName = Utils.StringFormat(MMSharepointConnector.Operation_RetrieveMembers, _spSite.DisplayName);
            _operation = CommandErrors.SPOperation.GetMembers;
        }

        public Site SPSite
        {
            get { return _spSite; }
        }

        public string SiteUrl
        {
            get { return _siteUrl; }
            // Each assignment replaces the site with a new one built from the URL; new Uri throws
            // on a null, relative or malformed string.
            set { _siteUrl = value; createSite(); }
        }

        public List<Member> Members
        {
            get
            {
                // After disconnectTwss the site is gone, so this yields null rather than throwing.
                if (_spSite == null) return null;
                return _spSite.Members;
            }
        }

        protected override bool startExecution()
        {
            try
            {
                base.startExecution();
                _spSite.GetMembersCompleted += _getMembersCompletedHandler;
                // A false return means the request did not start; the command is flagged cancelled
                // but startExecution still returns true.
                if (!_spSite.GetMembersFromSiteCollection())
                {
                    _cancelled = true;
                }

                return true;
            }
            catch (Exception e)
            {
                // Only this exception path makes startExecution return false.
                handleError(CommandErrors.ErrorCode.Unknown, e.Message, null, true, false);
            }

            return false;
        }

        protected override void disconnectTwss()
        {
            try
            {
                if (_spSite != null && _getMembersCompletedHandler != null) { _spSite.GetMembersCompleted -= _getMembersCompletedHandler; }
                if (_spSite != null && _getGroupsCompletedHandler != null) { _spSite.GetGroupsCompleted -= _getGroupsCompletedHandler; }

                // References are cleared only after unsubscribing, since the unsubscribe lines
                // need both the site and the handlers.
                _spSite = null;
                _getMembersCompletedHandler = null;
                _getGroupsCompletedHandler = null;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error disconnecting TWSS in SPMembersRetriever");
            }
        }

        private void createSite()
        {
            Uri siteUri = new Uri(_siteUrl);
            _spSite = new Site(TWSSLogReporter.SubReporter, siteUri);
        }

        private void _spSite_GetMembersCompleted(object sender)
        {
            try
            {
                Site spSite = sender as Site;
                if (!spSite.Success)
                {
                    handleError(CommandErrors.ErrorCode.Unknown, "", null, true, false);
                    return;
                }

                // Groups are requested only after members succeed, so a members failure never
                // starts the second stage.
                getGroups();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error getting Site members.");
                endExecution(CommandResult.Failed);
                return;
            }
        }

        private void getGroups()
        {
            // Subscribed here rather than in startExecution, so the groups handler is attached
            // only for a run that reached this stage.
            _spSite.GetGroupsCompleted += _getGroupsCompletedHandler;
            if (!_spSite.GetGroups())
            {
                _cancelled = true;
            }
        }

        private void _spSite_GetGroupsCompleted(object sender)
        {
            try
            {
                Site spSite = sender as Site;
                if (!spSite.Success)
                {
                    handleError(CommandErrors.ErrorCode.Unknown, "", null, true, false);
                    return;
                }
                else
                {
                    // The single place where this command ends as Successful.
                    endExecution(CommandResult.Successful);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error getting Site members.");
                endExecution(CommandResult.Failed);
                return;
            }
        }
    }
}
