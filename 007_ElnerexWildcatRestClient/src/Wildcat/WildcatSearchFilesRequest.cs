/*
 * Searches files in one account with a GET on the items path, passing the account reference id and
 * the query text as query-string items. Each object in the returned array becomes a file record.
 */
using System;
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatSearchFilesRequest : RestRequest<JArray>
    {
        private readonly string _accountRefId;
        private readonly string _query;
        private const string _basePath = "api/items";

        public WildcatSearchFilesRequest(string accountRefId, string query, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _accountRefId = accountRefId;
            _query = query;
        }

        /// <summary>
        /// Account and query are sent as query-string items; the builder joins them as they are, so
        /// they are encoded here.
        /// </summary>
        internal override string Url
        {
            get
            {
                var url = new UrlQueryBuilder(_basePath);
                // Escaping keeps reserved characters from splitting the query: a query of a&b=c is
                // sent as a%26b%3Dc. A null account id or query makes EscapeDataString throw when
                // Url is read.
                url.AppendQueryItem("accountRefId", Uri.EscapeDataString(_accountRefId));
                url.AppendQueryItem("query", Uri.EscapeDataString(_query));
                return url.Url;
            }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JArray jArray)
        {
            return jArray.JObjectsToList(t => new WildcatFile(t));
        }
    }
}
