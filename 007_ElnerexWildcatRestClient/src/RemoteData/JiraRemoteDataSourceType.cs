using Elnerex.IO.Utilities;
using Elnerex.Wildcat.RestClient.Utils;
using System;
using System.IO;
using EmjRemoteConnectionType = Elnerex.Wildcat.RestClient.Utils.RemoteConnectionType;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Implements the IRemoteDataSourceType
    /// </summary>
    internal class JiraRemoteDataSourceType : IRemoteDataSourceType
    {
        #region

        /// <summary>
        /// Gets the type URI for this remote data source type
        /// </summary>
        public string TypeUri
        {
            get
            {
                return SourceTypeUri;
            }
        }

        /// <summary>
        /// Gets the client class for this remote data source type
        /// </summary>
        public Type ClientType
        {
            get
            {
                return typeof(JiraRemoteDataClient);
            }
        }

        /// <summary>
        /// Gets the name of this remote data source type
        /// </summary>
        public string Name
        {
            get
            {
                return "Jira";
            }
        }

        /// <summary>
        /// Gets the image stream for this remote data source type
        /// </summary>
        public Stream ImageStream
        {
            get
            {
                // A new stream is requested on every read of this property.
                return ResoureUtilities.GetEmbeddedResourceStream("JiraSite.png");
            }
        }

        /// <summary>
        /// Gets the big image stream for this remote data source type
        /// </summary>
        public Stream BigImageStream
        {
            get
            {
                return ResoureUtilities.GetEmbeddedResourceStream("JiraSiteBig.png");
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets the source type URI
        /// </summary>
        internal static string SourceTypeUri
        {
            get
            {
                // This value is the namespace for every asset URI built and recognized by this
                // type; changing it stops existing asset URIs from being matched by
                // IsSourceAssetUri.
                return "http://www.vendor.example/MindManager/MmJira/2021/";
            }
        }

        /// <summary>
        /// Gets the name of the product for the license API
        /// </summary>
        internal static string LicenseProduct
        {
            get
            {
                return "JIRA";
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Determines whether connection type is enabled
        /// </summary>
        /// <param name="remoteConnectionType"></param>
        /// <returns><see langword="true" /> if the connection type is enabled, otherwise <see langword="false" /></returns>
        public bool IsEnabled(EmjRemoteConnectionType remoteConnectionType)
        {
            // Any connection type other than Cloud or OnPremises falls through to false.
            bool isEnabled = false;
            switch (remoteConnectionType)
            {
                case EmjRemoteConnectionType.Cloud:
                    // The answer is read from the shared options each time, so a change to the
                    // options is reflected on the next call.
                    isEnabled = JiraOptions.Instance.IsCloudConnectionEnabled;
                    break;
                case EmjRemoteConnectionType.OnPremises:
                    isEnabled = JiraOptions.Instance.IsOnPremisesConnectionEnabled;
                    break;
            }
            return isEnabled;
        }

        /// <summary>
        /// Gets the localized name for specified remote data command
        /// </summary>
        /// <param name="remoteDataCommand"></param>
        public string GetCommandName(EmjRemoteDataCommand remoteDataCommand)
        {
            // Commands other than the two add-connection commands yield an empty name, not an
            // exception.
            string commandName = string.Empty;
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
        /// Gets the name for Feedback
        /// </summary>
        /// <param name="remoteConnectionType"></param>
        public string GetFeedbackName(EmjRemoteConnectionType remoteConnectionType)
        {
            // Connection types other than Cloud or OnPremises yield an empty feedback name.
            string feedbackName = string.Empty;
            switch (remoteConnectionType)
            {
                case EmjRemoteConnectionType.Cloud:
                    feedbackName = "Cloud";
                    break;
                case EmjRemoteConnectionType.OnPremises:
                    // The on-premises connection type is reported as "Data Center", matching the
                    // data-center command name used above.
                    feedbackName = "Data Center";
                    break;
            }
            return feedbackName;
        }

        /// <summary>
        /// Gets a flag indicating that only one resource may be assigned to a task
        /// </summary>
        public bool IsResourceSingleAssigneeOnly
        {
            get
            {
                // Always true, so a task of this source type accepts at most one assigned
                // resource.
                return true;
            }
        }

        /// <summary>
        /// Checks that the URI represents a remote data asset
        /// </summary>
        /// <param name="uri">An asset URI</param>
        /// <returns>a <see langword="true" /> if is a Jira asset URI, otherwise <see langword="false" /> </returns>
        public bool IsAssetUri(string uri)
        {
            return IsSourceAssetUri(uri);
        }

        /// <summary>
        /// Generates a Uniform Resource Identifier (URI) for the RemoteDatSourceType, the connection and the (asset) identifier
        /// that uniquely identifies a Jira task
        /// </summary>
        /// <param name="sourceId">The source identifier which is a sub type</param>
        /// <param name="asset">The asset identifer of the task</param>
        /// <returns>A valid Jira asset URI</returns>
        public string BuildAssetUri(string sourceId, string asset)
        {
            return BuildSourceAssetUri(sourceId, asset);
        }


        /// <summary>
        /// Generates a Uniform Resource Identifier (URI) that uniquely identifies a Jira asset.
        /// </summary>
        ///<param name="sourceId">The source identifier which is a sub type</param>              
        ///<param name="asset">The asset identifier of the task</param>           
        /// <returns>a URI that includes the asset identifier</returns>
        internal static string BuildSourceAssetUri(string sourceId, string asset)
        {
            // With no source identifier the asset is placed directly under the type URI. Otherwise
            // the source identifier becomes a path segment between them, giving type URI, then
            // source, then asset.
            if (string.IsNullOrEmpty(sourceId))
            {
                // An empty string for the source identifier gives the same result as null here.
                return UriPath.Combine(SourceTypeUri, asset);
            }
            return UriPath.Combine(SourceTypeUri, sourceId, asset);
        }

        /// <summary>
        /// Checks that the URI represents an Jira asset
        /// </summary>
        /// <param name="uri">An URI representing a remote data asset</param>
        /// <returns>A <see langword="true" /> if is a Jira asset URI, otherwise <see langword="false" /> </returns>
        internal static bool IsSourceAssetUri(string uri)
        {
            //URI should be in our namespace
            if (string.IsNullOrEmpty(uri) || !Uri.IsWellFormedUriString(uri, UriKind.Absolute))
            {
                // A relative or malformed string is rejected here, before the Uri constructor is
                // reached for it.
                return false;
            }
            // Scheme, host and path are compared without query or fragment, so a URI with extra
            // query text or a trailing asset segment still counts as belonging to this source.
            string otherUri = new Uri(uri).GetComponents(UriComponents.Scheme | UriComponents.Host | UriComponents.Path, UriFormat.SafeUnescaped);
            // The source type URI is put through the same normalization so that both strings are
            // compared in the same form.
            string sourceUri = new Uri(SourceTypeUri).GetComponents(UriComponents.Scheme | UriComponents.Host | UriComponents.Path, UriFormat.SafeUnescaped);
            // The prefix test ignores case, so a scheme or path differing only in letter case is
            // still accepted, and any deeper path under the source URI matches.
            return otherUri.StartsWith(sourceUri, StringComparison.OrdinalIgnoreCase);
        }
        #endregion
    }
}
