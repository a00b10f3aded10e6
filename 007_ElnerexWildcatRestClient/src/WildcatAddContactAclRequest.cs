/*
 * Posts new ACL entries for an item together with a notification email. Execute stores every
 * argument so ResendInternal can rebuild the same body. It converts the group and user lists into
 * entries, wraps them with the email in RequestData, serializes that to JSON and posts it. The
 * inherited deserializer then reads the ACL lists from the reply.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	public class WildcatAddContactAclRequest : WildcatAclListsRequest
	{
		private List<WildcatGroupAcl> _groupAcls;
		private List<WildcatUserAcl> _userAcls;
		private string _emailSubject;
		private string _emailBody;

		public WildcatAddContactAclRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.AddContact; }
		}

		public bool Execute(string itemId, List<WildcatGroupAcl> groupAcls, List<WildcatUserAcl> userAcls, string emailSubject, string emailBody)
		{
			_itemId = itemId;
			_groupAcls = groupAcls;
			_userAcls = userAcls;
			_emailSubject = emailSubject;
			_emailBody = emailBody;

			List<UpdateAclRequestDataHelper.AclRequestEntry> aclList = UpdateAclRequestDataHelper.CreateAclList(groupAcls, userAcls);
			// The body takes the shape {email:{subject, body}, aclEntries:[...]} from the
			// DataMember names below, with group entries before user entries.
			var requestData = new RequestData(_emailSubject, emailBody, aclList);
			string requestJson = JsonUtilities.CreateJsonString(requestData);

			HttpContent requestContent = HttpContent.Create(requestJson, wwwFormUrlencodedContentTypeString);

			string aclUrl = AclRequestsUrls.GetItemAclUrl(_itemId);
			return SendPostRequest(aclUrl, requestContent);
		}

		internal override bool ResendInternal()
		{
			return Execute(_itemId, _groupAcls, _userAcls, _emailSubject, _emailBody);
		}

		/// <summary>
		/// EmailData and RequestData only fix the JSON member names through their DataMember
		/// attributes; their fields are set in the constructors and never read elsewhere in code.
		/// </summary>
		[DataContract]
		private class EmailData
		{
			[DataMember(Name = "subject")]
			private string _subject;

			[DataMember(Name = "body")]
			private string _body;

			public EmailData(string subject, string body)
			{
				_subject = subject;
				_body = body;
			}
		}

		[DataContract]
		private class RequestData
		{
			[DataMember(Name = "email")]
			private EmailData _email;

			[DataMember(Name = "aclEntries")]
			private List<UpdateAclRequestDataHelper.AclRequestEntry> _aclEntries;

			public RequestData(string emailSubject, string emailBody, List<UpdateAclRequestDataHelper.AclRequestEntry> aclEntries)
			{
				_email = new EmailData(emailSubject, emailBody);
				_aclEntries = aclEntries;
			}
		}
	}
}
