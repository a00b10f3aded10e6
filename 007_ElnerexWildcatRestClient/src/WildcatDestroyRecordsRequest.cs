/*
 * Sends a list of record ids to the destroy URL through the shared base Execute. It overrides
 * response parsing to return null. As a result this request never sets Results, and callers get no
 * per-item outcome.
 */
using System.Collections.Generic;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatDestroyRecordsRequest : WildcatDeleteRecordsRequestBase
    {
        #region constructor

        public WildcatDestroyRecordsRequest(RestRequestCallback callback)
            : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.DestroyRecords; }
        }
		#endregion

        #region public methods

        public bool Execute(List<string> itemIds)
        {
            return this.Execute(itemIds, RecordRequestsUrls.GetDestroyUrl());
        }
        #endregion

		#region internal methods

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            return null;  //no response data for destroy
        }
		#endregion
    }
}
