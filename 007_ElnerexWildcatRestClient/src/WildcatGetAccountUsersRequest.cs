using System.Collections.Generic;
using System.CodeDom;
using System.Linq;
using System.Runtime.Serialization.Json;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Request that lists the members of one account, optionally filtered by role.
    /// </summary>
    public class WildcatGetAccountUsersRequest : WildcatRequest
    {
        // Will be used if the request is resent.
        private string _accountRefId;
        private string _accountRole;

        // Constructs a WildcatGetAccountUsersRequest with a provided RestRequestCallback.
        public WildcatGetAccountUsersRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

        // Gets the Rest request type of this request.
        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetAccountUsers; }
        }

        // Deserializes the response object from the server.
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // The body must be a JSON array; each element becomes one WildcatAccountUser in the
            // same order.
            var jsonAccountUserData = HttpResponseUtilities<List<JsonAccountUserData>>.Deserialize(httpResponseMessage);
            var accountUsers = new List<WildcatAccountUser>();

            // An empty array yields an empty list rather than null.
            foreach (var jsonUserData in jsonAccountUserData)
            {
                accountUsers.Add(new WildcatAccountUser(jsonUserData));
            }

            return accountUsers;
        }

        // Executes the http request.
        public bool Execute(string accountRefId, string accountRole)
        {
            // Both arguments are kept so that a resend builds the identical address, including
            // whether the role filter was present.
            _accountRefId = accountRefId;
            _accountRole = accountRole;
            string url = UserRequestsUrls.GetAccountUsersUrl(_accountRefId, _accountRole);
            return SendGetRequest(url);
        }

        // sends the appropriate send request to the server
        internal override bool ResendInternal()
        {
            // Replays Execute with the stored values, so a null or empty role again leaves out the
            // role filter.
            return Execute(_accountRefId, _accountRole);
        }
    }
}
