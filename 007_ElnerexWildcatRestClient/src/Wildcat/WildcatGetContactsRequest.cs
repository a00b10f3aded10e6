/*
 * Gets the contact list with a GET to the contacts path and turns each object in the returned JSON
 * array into a contact.
 */
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public sealed class WildcatGetContactsRequest : RestRequest<JArray>
    {
        private const string _basePath = "api/contacts";

        public WildcatGetContactsRequest(RestRequestCallbacks callbacks) : base(callbacks)
        {
        }
        
        internal override string Url
        {
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        /// <summary>
        /// Each array element reaches the lambda as a JSON object and becomes one contact in the
        /// resulting list.
        /// </summary>
        internal override object ConvertResults(JArray jArray)
        {
            return jArray.JObjectsToList(t => new WildcatContact(t));
        }
    }
}
