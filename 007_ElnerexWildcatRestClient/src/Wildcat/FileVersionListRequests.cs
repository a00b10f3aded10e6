/*
 * Three requests on file versions, each giving the RestRequest base its route, its HTTP method and
 * the way the reply becomes a result. The list and promote requests take parsed JSON (an array and
 * an object) and wrap it in WildcatFileVersion and WildcatFile objects. The download request skips
 * JSON and passes the response body to a file instead. The constructors only store the ids, which
 * are read when Url is built.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// GET api/items/version/{fileId}: the versions of a file.
    /// </summary>
    public sealed class WildcatGetFileVersionListRequest : RestRequest<JArray>
    {
        private readonly string _fileId;
        private const string _basePath = "api/items/version";

        public WildcatGetFileVersionListRequest(string fileId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _fileId = fileId;
        }

        internal override string Url
        {
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_fileId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JArray jArray)
        {
            // Each object of the reply array is wrapped in a WildcatFileVersion.
            return jArray.JObjectsToList(t => new WildcatFileVersion(t));
        }
    }

    /// <summary>
    /// PUT api/items/version/promote/{fileId}/{versionId}: the version becomes the file's
    /// content; the reply is the file.
    /// </summary>
    public sealed class WildcatPromoteFileVersionRequest : RestRequest<JObject>
    {
        private readonly string _fileId;
        private readonly string _versionId;
        private const string _basePath = "api/items/version/promote";

        public WildcatPromoteFileVersionRequest(string fileId, string versionId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _fileId = fileId;
            _versionId = versionId;
        }

        internal override string Url
        {
            // Both ids become path segments in this order: fileId "f1" and versionId "v2" give
            // api/items/version/promote/f1/v2.
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_fileId, _versionId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }

    /// <summary>
    /// GET api/items/{versionId}/contents written to filePath.
    /// </summary>
    public class WildcatDownloadFileVersionRequest : RestRequest
    {
        private readonly string _versionId;
        private readonly string _filePath;
        private const string _basePath = "api/items";
        /// <summary>
        /// Each request object has its own downloader.
        /// </summary>
        private readonly FileDownloader _fileDownloader = new FileDownloader();

        public WildcatDownloadFileVersionRequest(string versionId, string filePath, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _versionId = versionId;
            _filePath = filePath;
        }

        internal override string Url
        {
            // Two AppendPath calls add the version id and then the literal "contents": version
            // "v2" gives api/items/v2/contents.
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_versionId).AppendPath("contents").Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        /// <summary>
        /// This overrides the response step instead of ConvertResults, so the body goes to the
        /// FileDownloader as raw content and is never parsed as JSON. The task's result is whatever
        /// DownloadAsync returns.
        /// </summary>
        protected override Task<object> ProcessResponseAsync()
        {
            return _fileDownloader.DownloadAsync(Response.Content, _filePath);
        }
    }
}
