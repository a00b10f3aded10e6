using System.CodeDom;
using System.Linq;
using System.Runtime.Serialization.Json;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Request that reads one account by id; the result is a WildcatAccount.
    /// </summary>
    public class WildcatGetAccountRequest : WildcatRequest
    {
        // Will be used if the request is resent.
        private string _accountId;

        // Constructs a WildcatGetAccountRequest with a provided RestRequestCallback.
        public WildcatGetAccountRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

        // Gets the Rest request type of this request.
        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetAccount; }
        }

        // Executes the http request.
        public bool Execute(string accountId)
        {
            // The id is stored so ResendInternal can send the same request again after a retryable
            // failure.
            _accountId = accountId;
            string url = AccountRequestsUrls.GetAccountUrl(_accountId);
            return SendGetRequest(url);
        }

        // sends the appropriate send request to the server
        internal override bool ResendInternal()
        {
            // Replays Execute with the stored id, rebuilding the address.
            return Execute(_accountId);
        }

        // Deserializes the response object from the server.
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // The body is expected as one JSON account object.
            var jsonGetAccountResponseData = HttpResponseUtilities<JsonAccountData>.Deserialize(httpResponseMessage);
            return new WildcatAccount(jsonGetAccountResponseData);
        }
    }
}
