/*
 * Fetches the contact list with a GET and turns each JSON contact into a WildcatContact.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatGetContactsRequest : WildcatRequest
    {
        public WildcatGetContactsRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

        public override RestRequestType RequestType
        {
            get
            {
                return RestRequestType.GetContacts;
            }
        }

        internal override object DeserializeResponse(
            Microsoft.Http.HttpResponseMessage httpResponseMessage)
        {
            // The body is a JSON array; an empty array gives an empty list.
            var contactsJson = HttpResponseUtilities<List<JsonContactData>>.Deserialize(httpResponseMessage);

            var contactsList = new List<WildcatContact>();

            foreach (var contactJson in contactsJson)
            {
                contactsList.Add(new WildcatContact(contactJson));
            }

            return contactsList;
        }

        #region Public methods

        /// <summary>
        /// The request takes no arguments, so ResendInternal can simply call it again.
        /// </summary>
        public bool Execute()
        {
            var relativeUrl = ContactRequestsUrls.GetContactsUrl();

            return SendGetRequest(relativeUrl);
        }
        #endregion

        internal override bool ResendInternal()
        {
            return Execute();
        }
    }
}
