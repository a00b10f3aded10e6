/*
 * Sends a list of record ids to the delete URL through the shared base Execute. The base stores
 * the arguments for resend and parses the per-item success and failure lists.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatDeleteRecordsRequest : WildcatDeleteRecordsRequestBase
    {
        #region constructor

        public WildcatDeleteRecordsRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.DeleteRecords; }
        }
        #endregion

		#region public methods

        public bool Execute(List<string> itemIds)
        {
            return this.Execute(itemIds, RecordRequestsUrls.GetDeleteUrl());
        }
		#endregion
    }
}
