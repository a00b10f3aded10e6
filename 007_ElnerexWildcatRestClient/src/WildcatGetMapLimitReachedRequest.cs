using System.CodeDom;
using System.Linq;
using System.Runtime.Serialization.Json;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Request asking whether the account has reached its map limit under a root folder.
    /// </summary>
    public class WildcatGetMapLimitReachedRequest : WildcatRequest
    {
        // Will be used if the request is resent.
        private string _accountId;
        private string _rootFolderId;

        // Constructs a WildcatGetMapLimitReachedRequest with a provided RestRequestCallback.
        public WildcatGetMapLimitReachedRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

        // Gets the Rest request type of this request.
        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetMapLimitReachedStatus; }
        }

        // Executes the http request.
        public bool Execute(string accountId, string rootFolderId)
        {
            // Both ids are stored so a resend rebuilds the identical address.
            _accountId = accountId;
            _rootFolderId = rootFolderId;
            var url = AccountRequestsUrls.GetMapLimitReachedUrl(_accountId, _rootFolderId);
            return SendGetRequest(url);
        }

        // sends the appropriate send request to the server
        internal override bool ResendInternal()
        {
            return Execute(_accountId, _rootFolderId);
        }

        // Deserializes the response object from the server.
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // The body is read as plain text, not JSON, and must be "true" or "false" in any case.
            var output = httpResponseMessage.Content.ReadAsString();
            // Any other text, including an empty body, makes bool.Parse throw FormatException.
            return bool.Parse(output);
        }

    }
}
