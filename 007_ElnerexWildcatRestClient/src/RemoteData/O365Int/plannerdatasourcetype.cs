/*
 * Describes Planner as one kind of remote data source: its display name, icons, client type, URI
 * root and when it is available. The icons are rendered from one SVG resource at 32 and 64 pixels,
 * each only on first access, and Dispose frees only the streams that were made. Asset URIs are
 * built and recognised relative to SourceTypeUri.
 */
using Elnerex.IO.Utilities;
using System;
using System.IO;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Planner as a data source type.
    /// </summary>
    internal class PlannerDataSourceType : IRemoteDataSourceType
    {
        /// <summary>
        /// Lazy rendering avoids converting the SVG until an icon is requested. Every later read of
        /// ImageStream returns this same stream instance.
        /// </summary>
        private Lazy<Stream> m_smallImageStream = new Lazy<Stream>(
            () => ImageUtilities.SvgToPng(Properties.Resources.SvgPlanner, new System.Drawing.Size(32, 32)));
        private Lazy<Stream> m_bigImageStream = new Lazy<Stream>(
            () => ImageUtilities.SvgToPng(Properties.Resources.SvgPlanner, new System.Drawing.Size(64, 64)));
       
        internal PlannerDataSourceType(IApplicationHost host)
        {
            Host = host;
        }
        #region properties
        internal IApplicationHost Host { get; }
        #endregion properties 
        #region IRemoteDataType
        public string TypeUri => SourceTypeUri;
        public Type ClientType => typeof(PlannerDataClient);
        public string Name => Properties.Resources.PlannerName;
        public Stream ImageStream => m_smallImageStream.Value;
        public Stream BigImageStream => m_bigImageStream.Value;
        internal static string SourceTypeUri => Elnerex.IO.Utilities.UriPath.Combine("http://www.vendor.example/MindManager/MmO365Itg/2025/", "Planner");
        /// <summary>
        /// Planner is offered only for the OnRoad connection type, and only when the host enables
        /// it.
        /// </summary>
        public bool IsEnabled(EmjRemoteConnectionType remoteConnectionType)
        {
            return remoteConnectionType == EmjRemoteConnectionType.OnRoad && Host.IsPlannerEnabled;
        }
        public string GetCommandName(EmjRemoteDataCommand remoteDataCommand)
        {
            return Properties.Resources.PlannerName;
        }
        public string GetFeedbackName(EmjRemoteConnectionType remoteConnectionType)
        {
            return "Planner";
        }
        public bool IsResourceSingleAssigneeOnly => false;
        public bool IsAssetUri(string uri)
        {
            // Uses the same SourceTypeUri root as BuildAssetUri, so URIs built here are recognised
            // by IsAssetUri.
            return RemoteDataUtilities.IsSourceAssetUri(SourceTypeUri, uri);
        }
        public string BuildAssetUri(string sourceId, string asset)
        {
            return RemoteDataUtilities.BuildSourceAssetUri(SourceTypeUri, sourceId, asset);
        }
        #endregion IRemoteDataType
        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
        }
        private protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Checking IsValueCreated first keeps Dispose from rendering an image only to
                // dispose of it.
                if (m_smallImageStream.IsValueCreated)
                {
                    m_smallImageStream.Value?.Dispose();
                }
                if (m_bigImageStream.IsValueCreated)
                {
                    m_bigImageStream.Value?.Dispose();
                }
            }
        }
        #endregion IDisposable
    }
}
