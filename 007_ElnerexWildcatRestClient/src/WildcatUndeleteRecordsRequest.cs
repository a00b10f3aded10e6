/*
 * Sends a list of record ids to the undelete URL through the shared base Execute. The base keeps
 * the ids for resend and reports per-item success and failure in Results.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
	public class WildcatUndeleteRecordsRequest : WildcatDeleteRecordsRequestBase
	{
		#region constructor

		public WildcatUndeleteRecordsRequest(RestRequestCallback callback) : base(callback)
		{
		}
		#endregion

		#region properties

		public override RestRequestType RequestType
		{
			get { return RestRequestType.UndeleteRecords; }
		}
		#endregion

        #region public methods

        public bool Execute(List<string> itemIds)
        {
            return this.Execute(itemIds, RecordRequestsUrls.GetUndeleteUrl());
        }
        #endregion
	}
}
