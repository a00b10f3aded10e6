/*
 * Base for file requests whose response body is a single file record, which it deserializes from
 * JSON and wraps as a WildcatFile.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatFileRequest : WildcatRequest
    {
        protected WildcatFileRequest(RestRequestCallback callback) : base(callback) { }

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            var jsonFileData = HttpResponseUtilities<JsonFileData>.Deserialize(httpResponseMessage);
            return new WildcatFile(jsonFileData);
        }
    }
}
