/*
 * Shared sender for bulk record operations that PUT a JSON array of ids to an operation-specific
 * URL. Subclasses choose the URL and call the protected Execute, which stores the ids and URL for
 * ResendInternal. The default DeserializeResponse fills Results with the ids the server reports as
 * succeeded and as failed.
 */
using System.Collections.Generic;
using Microsoft.Http;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatDeleteRecordsRequestBase : WildcatRequest
    {
		#region fields

        /// <summary>
        /// Held by reference for resend, so any changes the caller makes to the list afterwards are
        /// sent on a resend.
        /// </summary>
        protected List<string> _itemIds;
        protected string _url;
		#endregion

		#region constructor

        protected WildcatDeleteRecordsRequestBase(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public RequestResults Results { get; internal set; }

        #endregion

        #region protected methods

        protected bool Execute(List<string> itemIds, string url)
        {
            _itemIds = itemIds;
            _url = url;
            // The ids serialize as a plain JSON array, for example ["a","b"].
            string requestString = JsonUtilities.CreateJsonString(_itemIds);
            HttpContent content = HttpContent.Create(requestString, wwwFormUrlencodedContentTypeString);
            return SendPutRequest(_url, content);
        }
        #endregion

		#region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_itemIds, _url);
        }

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // Each response replaces Results with a fresh RequestResults; a list missing from the
            // JSON stays null.
            Results = new RequestResults();
            ResponseData successOrFail = HttpResponseUtilities<ResponseData>.Deserialize(httpResponseMessage);
            Results.SuccessfulItems = successOrFail.successfulItems;
            Results.FailedItems = successOrFail.failedItems;
            return this.Results;
        }
        #endregion

		#region internal classes

        public class RequestResults
        {
            /// <summary>
            /// Internal, so only this assembly can create results while callers just read them.
            /// </summary>
            internal RequestResults()
            {
            }

            public List<string> SuccessfulItems { get; internal set; }
            public List<string> FailedItems { get; internal set; }
        }

        [DataContract]
        protected class ResponseData
        {
            [DataMember]
            public List<string> successfulItems;
            [DataMember]
            public List<string> failedItems;
        }
        #endregion
    }
}
