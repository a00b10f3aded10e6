/*
 * Fetches a file's contents with a GET to its contents path. Instead of parsing JSON, it hands the
 * response body and the local path to a file downloader.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient.Framework;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatDownloadFileRequest : RestRequest
    {
        private readonly string _filePath;
        private readonly string _fileId;
        private const string _basePath = "api/items";
        /// <summary>
        /// Each request creates its own downloader when the request itself is created.
        /// </summary>
        private readonly FileDownloader _fileDownloader = new FileDownloader();

        public WildcatDownloadFileRequest(string fileId, string filePath, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _fileId = fileId;
            _filePath = filePath;
        }

        internal override string Url
        {
            // api/items/${fileId}/contents
            get { return new UrlQueryBuilder(_basePath).AppendPath(_fileId).AppendPath("contents"); }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        /// <summary>
        /// This overrides the response step, so the request's result is whatever the downloader's
        /// task produces.
        /// </summary>
        protected override Task<object> ProcessResponseAsync()
        {
            return _fileDownloader.DownloadAsync(Response.Content, _filePath);
        }
    }
}
