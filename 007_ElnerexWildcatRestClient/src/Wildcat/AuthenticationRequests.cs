using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// Request that signs in with the stored user id and password; its response carries the session
    /// id and the account list.
    /// </summary>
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
        /// Returning false keeps the request body, which holds the password, out of the logs.
        /// </summary>
        internal override bool AllowContentLogging
        {
            get { return false; }
        }

        protected override HttpContent CreateContent()
        {
            return HttpContentUtilities.CreateJsonContent(new
            {
                userId = ConvertSpecialCharacters(_userId),
                password = ConvertSpecialCharacters(_password)
            });
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatConnectResponseData(jObject);
        }

        /// <summary>
        /// Doubles each backslash and then escapes each double quote, so a\"b becomes a\\\"b.
        /// Backslashes go first, otherwise the backslashes added for quotes would be doubled as
        /// well.
        /// </summary>
        private static string ConvertSpecialCharacters(string inputString)
        {
            return inputString.Replace("\\", "\\\\").Replace("\"", "\\\"");
        }
    }

    /// <summary>
    /// Ends the session by sending DELETE to the same endpoint the sign-in request posts to.
    /// </summary>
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
