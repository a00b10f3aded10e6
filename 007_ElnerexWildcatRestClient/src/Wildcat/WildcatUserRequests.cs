/*
 * Requests on users and accounts. Two of them take parsed JSON and wrap each user in a WildcatUser
 * or a WildcatAccountUser. The map-limit check instead reads the reply body as text and turns it
 * into a bool. All three build their URL only from the values the constructor stored.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// GET api/users/{userId}.
    /// </summary>
    public sealed class WildcatGetUserRequest : RestRequest<JObject>
    {
        private readonly string _userId;
        private const string _basePath = "api/users";

        public WildcatGetUserRequest(string userId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _userId = userId;
        }

        internal override string Url
        {
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_userId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatUser(jObject);
        }
    }

    /// <summary>
    /// GET api/users?accountRefId=[&amp;accountRole=]: the users of an account, optionally of one
    /// role only.
    /// </summary>
    public sealed class WildcatGetAccountUsersRequest : RestRequest<JArray>
    {
        private readonly string _accountRefId;
        private readonly string _accountRole;
        private const string _basePath = "api/users";

        public WildcatGetAccountUsersRequest(string accountRefId, string accountRole = null, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _accountRefId = accountRefId;
            _accountRole = accountRole;
        }

        internal override string Url
        {
            get
            {
                // accountRefId is always sent. accountRole is appended only when non-empty, so
                // null and "" both ask for the users of every role.
                var url = new Framework.UrlQueryBuilder(_basePath).AppendQueryItem("accountRefId", _accountRefId);
                if (!string.IsNullOrEmpty(_accountRole))
                {
                    url.AppendQueryItem("accountRole", _accountRole);
                }
                return url.Url;
            }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JArray jArray)
        {
            // Each object of the reply array becomes a WildcatAccountUser, a different type from
            // the WildcatUser that the single-user request returns.
            return jArray.JObjectsToList(t => new WildcatAccountUser(t));
        }
    }

    /// <summary>
    /// GET api/accounts/{accountId}/mapCountExceeded?rootFolderId=: the reply is the plain text
    /// "true" or "false".
    /// </summary>
    public sealed class WildcatGetMapLimitReachedRequest : RestRequest
    {
        private readonly string _accountId;
        private readonly string _rootFolderId;
        private const string _basePath = "api/accounts";

        public WildcatGetMapLimitReachedRequest(string accountId, string rootFolderId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _accountId = accountId;
            _rootFolderId = rootFolderId;
        }

        internal override string Url
        {
            get
            {
                // The account id and the literal "mapCountExceeded" become two path segments, and
                // the root folder is a query item: account "a1" and folder "r9" give
                // api/accounts/a1/mapCountExceeded?rootFolderId=r9.
                return new Framework.UrlQueryBuilder(_basePath).AppendPath(_accountId, "mapCountExceeded")
                    .AppendQueryItem("rootFolderId", _rootFolderId).Url;
            }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        protected override async Task<object> ProcessResponseAsync()
        {
            // ConfigureAwait(false) lets the rest of the method run without going back to the
            // caller's synchronization context.
            var output = await Response.Content.ReadAsStringAsync().ConfigureAwait(false);
            // Trim drops surrounding whitespace such as a trailing newline. bool.Parse ignores
            // case, so "True" also works, and any other text throws a FormatException that faults
            // the returned task.
            return bool.Parse(output.Trim());
        }
    }
}
