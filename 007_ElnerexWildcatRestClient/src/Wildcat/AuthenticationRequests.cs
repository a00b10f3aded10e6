/*
 * Builds the two requests for the authentication endpoint. One is a POST that carries the user id
 * and password as JSON; its reply becomes connect response data. The other is a DELETE with no
 * body that ends the session. Both share the same relative path and are sent by the client's
 * connect and disconnect flows.
 */
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    internal class WildcatConnectRequest : RestRequest<JObject>
    {
        private readonly string _userId;
        private readonly string _password;
        private const string _authenticateUrl = "api/authenticate";

        public WildcatConnectRequest(string userId, string password, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _userId = userId;
            _password = password;
        }

        internal override string Url
        {
            get { return _authenticateUrl; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        /// <summary>
        /// Content logging is switched off for this request, whose body carries the password.
        /// </summary>
        internal override bool AllowContentLogging
        {
            get { return false; }
        }

        protected override HttpContent CreateContent()
        {
            // The JSON serializer escapes backslashes and quotes itself.
            return HttpContentUtilities.CreateJsonContent(new
            {
                userId = _userId,
                password = _password
            });
        }

        /// <summary>
        /// The whole reply object is wrapped; its user, session id and accounts are read in that
        /// type's constructor.
        /// </summary>
        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatConnectResponseData(jObject);
        }
    }

    internal class WildcatDisconnectRequest : RestRequest
    {
        private const string _authenticateUrl = "api/authenticate";

        public WildcatDisconnectRequest(RestRequestCallbacks callbacks = null) : base(callbacks)
        {
        }

        internal override string Url
        {
            get { return _authenticateUrl; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Delete; }
        }
    }
}
