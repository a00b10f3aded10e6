/*
 * Describes one remote data source type to the host: its type URI, client class, display name and
 * embedded icons, plus per-connection-kind enablement, command labels and feedback labels.
 * Enablement is read from the shared JiraOptions singleton on every call, so option changes apply
 * without recreating this object. Asset URI checks and construction both go through
 * RemoteDataUtilities with the same static SourceTypeUri, keeping built and recognised URIs
 * consistent.
 */
using System;
using System.IO;
using Elnerex.Wildcat.RestClient.Utils;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    internal class JiraDataSourceType : IRemoteDataSourceType
    {
        #region Constructors

        internal JiraDataSourceType(IApplicationHost host)
        {
            Host = host;
        }

        #endregion Constructors

        #region Properties

        internal IApplicationHost Host { get; private set; }

        #endregion Properties

        #region IRemoteDataSourceType Members

        public string TypeUri => SourceTypeUri;

        public Type ClientType => typeof (JiraDataClient);

        public string Name => Properties.Resources.JiraName;

        /// <summary>
        /// Each read of this property, and of BigImageStream, calls GetEmbeddedResourceStream again
        /// rather than reusing an earlier stream.
        /// </summary>
        public Stream ImageStream => ResoureUtilities.GetEmbeddedResourceStream("JiraSite.png");

        public Stream BigImageStream => ResoureUtilities.GetEmbeddedResourceStream("JiraSiteBig.png");

        #endregion IRemoteDataSourceType Members

        #region Internal metadata

        /// <summary>
        /// Static so that TypeUri, IsAssetUri and BuildAssetUri all share one prefix value.
        /// </summary>
        internal static string SourceTypeUri => @"http://www.elnerex.com/MindManager/MmJira/2021/";

        internal static string LicenseProduct => "JIRA";

        /// <summary>
        /// Any connection type other than Cloud or OnPremises matches no case and returns false.
        /// </summary>
        public bool IsEnabled(EmjRemoteConnectionType remoteConnectionType)
        {
            bool isEnabled = false;

            switch (remoteConnectionType)
            {
                case EmjRemoteConnectionType.Cloud:
                    isEnabled = JiraOptions.Instance.IsCloudConnectionEnabled;
                    break;

                case EmjRemoteConnectionType.OnPremises:
                    isEnabled = JiraOptions.Instance.IsOnPremisesConnectionEnabled;
                    break;
            }

            return isEnabled;
        }

        /// <summary>
        /// Commands other than the two add-connection ones return an empty string; the on-premises
        /// command maps to the Data Center label resource.
        /// </summary>
        public string GetCommandName(EmjRemoteDataCommand remoteDataCommand)
        {
            var commandName = string.Empty;

            switch (remoteDataCommand)
            {
                case EmjRemoteDataCommand.AddCloudConnection:
                    commandName = Properties.Resources.JiraAddCloudConnectionCommand;
                    break;

                case EmjRemoteDataCommand.AddOnPremisesConnection:
                    commandName = Properties.Resources.JiraAddDataCenterConnectionCommand;
                    break;
            }

            return commandName;
        }

        /// <summary>
        /// On-premises connections are reported as "Data Center"; unmatched types yield an empty
        /// string.
        /// </summary>
        public string GetFeedbackName(EmjRemoteConnectionType remoteConnectionType)
        {
            var feedbackName = string.Empty;

            switch (remoteConnectionType)
            {
                case EmjRemoteConnectionType.Cloud:
                    feedbackName = "Cloud";
                    break;

                case EmjRemoteConnectionType.OnPremises:
                    feedbackName = "Data Center";
                    break;
            }

            return feedbackName;
        }

        public bool IsResourceSingleAssigneeOnly => true;

        #endregion Internal metadata

        #region Internal methods

        public bool IsAssetUri(string uri)
        {
            return RemoteDataUtilities.IsSourceAssetUri(SourceTypeUri, uri);
        }

        public string BuildAssetUri(string sourceId, string asset)
        {
            return RemoteDataUtilities.BuildSourceAssetUri(SourceTypeUri, sourceId, asset);
        }

        #endregion Internal methods
    }
}
