/*
 * Reads an item's ACL lists with a GET on its ACL URL. The id goes into the inherited _itemId for
 * ResendInternal, and the base class parses the reply.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatGetAclListsRequest : WildcatAclListsRequest
	{
		public WildcatGetAclListsRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.GetAclLists; }
		}

		public bool Execute(string itemId)
		{
			_itemId = itemId;
			string aclUrl = AclRequestsUrls.GetItemAclUrl(_itemId);
			return SendGetRequest(aclUrl);
		}

		internal override bool ResendInternal()
		{
			return Execute(_itemId);
		}
	}
}
