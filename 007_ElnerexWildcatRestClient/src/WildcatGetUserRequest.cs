using System.CodeDom;
using System.Linq;
using System.Runtime.Serialization.Json;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Request that reads one user by id; the parsed result is a WildcatUser.
    /// </summary>
    public class WildcatGetUserRequest : WildcatRequest
    {
        // Will be used if the request is resent.
        private string _userId;

        // Constructs a WildcatGetUserRequest with a provided RestRequestCallback.
        public WildcatGetUserRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

        // Gets the Rest request type of this request.
        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetUser; }
        }

        // Deserializes the response object from the server.
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // The body is read as a single JSON user object; an answer shaped as a list would not
            // fit JsonUserData.
            var jsonUserData = HttpResponseUtilities<JsonUserData>.Deserialize(httpResponseMessage);
            return new WildcatUser(jsonUserData);
        }

        // Executes the http request.
        public bool Execute(string userId)
        {
            // The id is stored before sending so that ResendInternal can rebuild the same address
            // when a retry is allowed.
            _userId = userId;
            string url = UserRequestsUrls.GetUserUrl(_userId);
            return SendGetRequest(url);
        }

        // sends the appropriate send request to the server
        internal override bool ResendInternal()
        {
            // Replays Execute with the stored id, so a resend also overwrites _userId with the
            // same value.
            return Execute(_userId);
        }
    }
}
