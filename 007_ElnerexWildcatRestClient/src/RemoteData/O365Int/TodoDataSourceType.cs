/*
 * Describes the To-do remote data source: its type URI, client type, display names and icons. The
 * icons are rendered lazily from one SVG resource at 32 and 64 pixels. The source is enabled only
 * for SendTo connections when the host reports To-do as enabled. Asset URIs are built and
 * recognized relative to SourceTypeUri.
 */
using System;
using System.IO;
using System.Drawing;
using Elnerex.IO.Utilities;

using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal class TodoDataSourceType : IRemoteDataSourceType, IDisposable
    {
        internal TodoDataSourceType(IApplicationHost host) => 
            Host = host;

        internal IApplicationHost Host { get; }

        public string TypeUri => SourceTypeUri;
        public Type ClientType => typeof(TodoDataClient);
        public string Name => Resources.TodoName;

        public Stream ImageStream => m_smallImageStream.Value;
        public Stream BigImageStream => m_bigImageStream.Value;

        /// <summary>
        /// Both asset helpers receive this value, so it is the shared key for every asset URI this
        /// type builds or recognizes.
        /// </summary>
        internal static string SourceTypeUri => UriPath.Combine("http://www.vendor.example/MindManager/MmO365Itg/2025/", "To-do");

        public bool IsEnabled(EmjRemoteConnectionType remoteConnectionType) =>
            (remoteConnectionType == EmjRemoteConnectionType.SendTo) && Host.IsToDoEnabled;

        public string GetCommandName(EmjRemoteDataCommand remoteDataCommand) => Resources.TodoName;
        public string GetFeedbackName(EmjRemoteConnectionType remoteConnectionType) => "To-do";

        public bool IsResourceSingleAssigneeOnly => false;

        public bool IsAssetUri(string uri) => RemoteDataUtilities.IsSourceAssetUri(SourceTypeUri, uri);

        public string BuildAssetUri(string sourceId, string asset) =>
                                    RemoteDataUtilities.BuildSourceAssetUri(SourceTypeUri, sourceId, asset);

        #region IDispose
        public void Dispose() => Dispose(true);

        private protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // IsValueCreated is checked so that disposing does not force an SVG render just to
                // dispose its result.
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
        #endregion IDispose

        /// <summary>
        /// Lazy renders on first access and then returns the same Stream instance every time, so
        /// all readers of ImageStream share its position.
        /// </summary>
        private System.Lazy<Stream> m_smallImageStream = new System.Lazy<Stream>(
                new Func<Stream>(() => ImageUtilities.SvgToPng(Resources.SvgTodo, new Size(32, 32))));
        private System.Lazy<Stream> m_bigImageStream = new System.Lazy<Stream>(
                new Func<Stream>(() => ImageUtilities.SvgToPng(Resources.SvgTodo, new Size(64, 64))));
    }
}
