/*
 * Shared base for requests whose reply lists an item's ACL entries. Subclasses set _itemId and
 * send the request, and DeserializeResponse splits the reply into the user and group lists held in
 * Results.
 */
using System.Collections.Generic;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	public abstract class WildcatAclListsRequest : WildcatRequest
	{
		protected string _itemId;

		protected WildcatAclListsRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public RequestResults Results { get; internal set; }

		internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
		{
			Results = new RequestResults();

			List<JsonAclData> aclResultsList = HttpResponseUtilities<List<JsonAclData>>.Deserialize(httpResponseMessage);
			// Entries with group data go to GroupAcls even if they also hold user data; entries
			// with neither are dropped.
			foreach (JsonAclData aclData in aclResultsList) {
				if (aclData.GroupAclData != null) {
					Results.GroupAcls.Add(new WildcatGroupAcl(aclData.GroupAclData));
				}
				else if (aclData.UserAclData != null) {
					Results.UserAcls.Add(new WildcatUserAcl(aclData.UserAclData));
				}
			}

			return Results;
		}

		public class RequestResults
		{
			internal RequestResults()
			{
				UserAcls = new List<WildcatUserAcl>();
				GroupAcls = new List<WildcatGroupAcl>();
			}

			public List<WildcatUserAcl> UserAcls { get; internal set; }

			public List<WildcatGroupAcl> GroupAcls { get; internal set; }
		}
	}
}
