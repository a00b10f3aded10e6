/*
 * Fetches one file record with a GET to the item's own path, such as api/items/42 for file id 42.
 * The JSON reply is read into a file record, including its check-out details when the file is
 * checked out.
 */
using System.Net.Http;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatGetFileRequest : RestRequest<JObject>
    {
        private readonly string _fileId;
        private const string _basePath = "api/items";

        public WildcatGetFileRequest(string fileId, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _fileId = fileId;
        }

        internal override string Url
        {
            // api/items/${itemId}
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_fileId); }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }
}
