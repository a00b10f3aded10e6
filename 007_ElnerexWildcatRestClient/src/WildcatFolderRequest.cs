/*
 * Base for requests that answer with a single folder. It deserializes the JSON body into folder
 * data and wraps it as a WildcatFolder.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatFolderRequest : WildcatRequest
    {
        #region constructor

        protected WildcatFolderRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region internal methods

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            JsonFolderData jsonFolder = HttpResponseUtilities<JsonFolderData>.Deserialize(httpResponseMessage);
            return new WildcatFolder(jsonFolder);
        }
        #endregion
    }
}
