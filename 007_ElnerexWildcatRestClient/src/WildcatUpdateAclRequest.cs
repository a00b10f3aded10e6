/*
 * Replaces an item's ACL entries. UpdateAclRequestDataHelper turns group and user ACL objects into
 * AclRequestEntry records whose DataMember names shape the JSON, and the add-contact request
 * reuses the same helper. WildcatUpdateAclRequest serializes that list, sends it with PUT to the
 * item's ACL URL and lets the inherited deserializer read the reply.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	internal static class UpdateAclRequestDataHelper
	{
		internal static List<AclRequestEntry> CreateAclList(List<WildcatGroupAcl> groupAcls, List<WildcatUserAcl> userAcls)
		{
			var aclList = new List<AclRequestEntry>();
			// Group entries come first, then user entries, and a null list adds nothing. For
			// example, two groups and one user give three entries, with the groups at indexes 0
			// and 1.
			if (groupAcls != null) {
				foreach (WildcatGroupAcl groupAcl in groupAcls) {
					aclList.Add(new AclRequestEntry(groupAcl));
				}
			}
			if (userAcls != null) {
				foreach (WildcatUserAcl userAcl in userAcls) {
					aclList.Add(new AclRequestEntry(userAcl));
				}
			}
			return aclList;
		}

		[DataContract]
		internal class AclRequestEntry
		{
			[DataMember(Name = "aclType")]
			private string _aclType;

			/// <summary>
			/// EmitDefaultValue false leaves null fields out of the JSON, so a USER entry has no
			/// aclGroupName and a GROUP entry has no user fields.
			/// </summary>
			[DataMember(Name = "userRefId", EmitDefaultValue = false)]
			private string _userRefId;

			[DataMember(Name = "accountRole", EmitDefaultValue = false)]
			private string _accountRole;

			[DataMember(Name = "firstName", EmitDefaultValue = false)]
			private string _firstName;

			[DataMember(Name = "lastName", EmitDefaultValue = false)]
			private string _lastName;

			[DataMember(Name = "emailAddress", EmitDefaultValue = false)]
			private string _emailAddress;

			[DataMember(Name = "aclGroupName", EmitDefaultValue = false)]
			private string _aclGroupName;

			[DataMember(Name = "permissions")] 
			private List<string> _permissions = new List<string>();

			public AclRequestEntry(WildcatUserAcl acl)
			{
				_aclType = "USER";
				_userRefId = acl.UserRefId;
				_accountRole = acl.AccountRole;
				_emailAddress = acl.EmailAddress;
				_firstName = acl.FirstName;
				_lastName = acl.LastName;
				// AddRange throws ArgumentNullException when the ACL's Permissions is null.
				_permissions.AddRange(acl.Permissions);
			}

			public AclRequestEntry(WildcatGroupAcl acl)
			{
				_aclType = "GROUP";
				_aclGroupName = acl.AclGroupName;
				_permissions.AddRange(acl.Permissions);
			}
		}
	}

	public class WildcatUpdateAclRequest : WildcatAclListsRequest
	{
		private List<WildcatGroupAcl> _groupAcls;
		private List<WildcatUserAcl> _userAcls;

		public WildcatUpdateAclRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.UpdateAcl; }
		}

		public bool Execute(string itemId, List<WildcatGroupAcl> groupAcls, List<WildcatUserAcl> userAcls)
		{
			_itemId = itemId;
			_groupAcls = groupAcls;
			_userAcls = userAcls;

			string aclUrl = AclRequestsUrls.GetItemAclUrl(_itemId);

			List<UpdateAclRequestDataHelper.AclRequestEntry> aclList = UpdateAclRequestDataHelper.CreateAclList(groupAcls, userAcls);

			// Serializing the list itself makes the body a bare JSON array rather than an object.
			string requestJson = JsonUtilities.CreateJsonString(aclList);

			HttpContent requestContent = HttpContent.Create(requestJson, wwwFormUrlencodedContentTypeString);
			return SendPutRequest(aclUrl, requestContent);
		}

		internal override bool ResendInternal()
		{
			return Execute(_itemId, _groupAcls, _userAcls);
		}
	}
}
