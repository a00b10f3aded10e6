/*
 * Models access control entries for an item and the requests that read and change them under
 * api/acl, plus file check-out and check-in requests under api/items. Each entry is a
 * WildcatAclData with a type and a permission list. The user and group subclasses add their own
 * fields, and their JsonProperty names fix the wire format. A GET reply is split into user and
 * group lists by aclType. The update and add requests merge group entries, then user entries, into
 * one list and serialize it with default values omitted. The check-in requests share one address
 * and one result conversion; they differ only in HTTP method and body.
 */
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Collections.Generic;
using Elnerex.Wildcat.RestClient.Extensions;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public abstract class WildcatAclData
    {
        /// <summary>
        /// These JSON names serve both for reading replies and, through JsonProperty, for writing
        /// request bodies, so changing one alters both directions.
        /// </summary>
        private const string _permisions        = "permissions";
        private const string _aclType           = "aclType";

        internal WildcatAclData(JObject jObject)
        {
            // A null object leaves AclType and Permissions null; only the other constructor
            // guarantees a non-null list.
            if (jObject != null)
            {
                AclType = (string)jObject[_aclType];
                Permissions = jObject.JTokensToList<string>(_permisions);
            }
        }

        internal WildcatAclData(string aclType, List<string> permissions)
        {
            AclType = aclType;
            // Null permissions become an empty list, which is still written as [] when defaults
            // are ignored, because an empty list is not a default value.
            Permissions = (permissions != null ? permissions : new List<string>());
        }

        [JsonProperty(PropertyName = _aclType)]
        public string AclType { get; private set; }

        [JsonProperty(PropertyName = _permisions)]
        public List<string> Permissions { get; private set; }
    }

    public class WildcatUserAcl : WildcatAclData
    {
        private const string _userRefId         = "userRefId";
        private const string _contactRefId      = "contactRefId";
        private const string _accountRole       = "accountRole";
        private const string _invitationStatus  = "invitationStatus";
        private const string _emailAddress      = "emailAddress";
        private const string _firstName         = "firstName";
        private const string _lastName          = "lastName";

        /// <summary>
        /// Reads the user fields from the same object the base constructor used; fields absent from
        /// the reply stay null.
        /// </summary>
        internal WildcatUserAcl(JObject jObject) : base(jObject)
        {
            UserRefId = (string)jObject[_userRefId];
            AccountRole = (string)jObject[_accountRole];
            InvitationStatus = (string)jObject[_invitationStatus];

            EmailAddress = (string)jObject[_emailAddress];
            FirstName = (string)jObject[_firstName];
            LastName = (string)jObject[_lastName];
        }

        /// <summary>
        /// Identifies an existing user by reference id; the name and email fields stay null and are
        /// left out of request bodies that ignore defaults.
        /// </summary>
        public WildcatUserAcl(string userRefId, string accountRole, List<string> permissions) : base("USER", permissions)
        {
            UserRefId = userRefId;
            AccountRole = accountRole;
        }

        /// <summary>
        /// Identifies a user by email and name instead, leaving UserRefId null, so the entry is
        /// sent without userRefId.
        /// </summary>
        public WildcatUserAcl(string emailAddress, string accountRole, string firstName, string lastName, List<string> permissions) : base("USER", permissions)
        {
            EmailAddress = emailAddress;
            AccountRole = accountRole;
            FirstName = firstName;
            LastName = lastName;
        }

        [JsonProperty(PropertyName = _accountRole)]
        public string AccountRole { get; private set; }

        [JsonProperty(PropertyName = _userRefId)]
        public string UserRefId { get; private set; }

        [JsonProperty(PropertyName = _invitationStatus)]
        public string InvitationStatus { get; private set; }

        [JsonProperty(PropertyName = _emailAddress)]
        public string EmailAddress { get; private set; }

        [JsonProperty(PropertyName = _firstName)]
        public string FirstName { get; private set; }

        [JsonProperty(PropertyName = _lastName)]
        public string LastName { get; private set; }
    }

    public class WildcatGroupAcl : WildcatAclData
    {
        private const string _aclGroupName       = "aclGroupName";

        /// <summary>
        /// Group entries read only the group name beyond the base fields; with no public
        /// constructor, code outside this assembly gets them only from parsed replies.
        /// </summary>
        internal WildcatGroupAcl(JObject jObject) : base(jObject)
        {
            AclGroupName = (string)jObject[_aclGroupName];
        }

        [JsonProperty(PropertyName = _aclGroupName)]
        public string AclGroupName { get; private set; }

    }

    /// <summary>
    /// Holds a users item acl
    /// </summary>
    public class WildcatAclListsResponseData
    {
        /// <summary>
        /// Both lists are created before the loop, so they are empty rather than null when the
        /// reply holds no matching entries.
        /// </summary>
        public List<WildcatUserAcl> UserAcls { get; private set; }
        public List<WildcatGroupAcl> GroupAcls { get; private set; }

        internal WildcatAclListsResponseData(JArray jArray)
        {
            UserAcls = new List<WildcatUserAcl>();
            GroupAcls = new List<WildcatGroupAcl>();

            // Entries are routed by the exact, case-sensitive aclType string; any other value or a
            // missing type is skipped, so the two lists may hold fewer items than the reply.
            foreach (JToken jToken in jArray)
            {
                string aclType = (string)jToken["aclType"];
                if (aclType == "GROUP")
                {
                    GroupAcls.Add(new WildcatGroupAcl(jToken as JObject));
                }
                else if (aclType == "USER")
                {
                    UserAcls.Add(new WildcatUserAcl(jToken as JObject));
                }
            }
        }
    }

    /// <summary>
    /// A request to get a users Acls
    /// </summary>
    public sealed class WildcatGetAclListsRequest : RestRequest<JArray>
    {
        private readonly string _itemId;

        public WildcatGetAclListsRequest(string itemId, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _itemId = itemId;
        }

        #region Private Members

        private const string _basePath = "api/acl";

       #endregion

        #region RestRequest<T> Members

        internal override string Url
        {
            get
            {
                return new UrlQueryBuilder(_basePath).AppendPath(_itemId).Url;
            }
        }
        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        /// <summary>
        /// The result is typed as object, so callers must cast it to WildcatAclListsResponseData.
        /// </summary>
        internal override object ConvertResults(JArray jArray)
        {
            return new WildcatAclListsResponseData(jArray);
        }

        #endregion
    }

    /// <summary>
    /// A request to update an item's Acls
    /// </summary>
    public sealed class WildcatUpdateAclRequest : RestRequest
    {
        private readonly string _itemId;
        private readonly List<WildcatGroupAcl> _groupAcls;
        private readonly List<WildcatUserAcl> _userAcls;

        public WildcatUpdateAclRequest(string itemId, List<WildcatGroupAcl> groupAcls, List<WildcatUserAcl> userAcls, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _itemId = itemId;
            _groupAcls = groupAcls;
            _userAcls = userAcls;
        }

        #region Private Members

        private const string _basePath = "api/acl";

        #endregion

        #region RestRequest<T> Members

        internal override string Url
        {
            get
            {
                return new UrlQueryBuilder(_basePath).AppendPath(_itemId).Url;
            }
        }
        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        /// <summary>
        /// Groups are added before users. Json.NET writes each entry with its runtime type's
        /// properties, so user and group fields both appear even though the list is typed as
        /// WildcatAclData.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            List<WildcatAclData> body = new List<WildcatAclData>();
            // Null lists are skipped, so passing null for both sends an empty array, [].
            if (_groupAcls != null)
            {
                body.AddRange(_groupAcls);
            }
            if (_userAcls != null)
            {
                body.AddRange(_userAcls);
            }

            // Ignoring defaults drops null properties; for example, a user entry built from an
            // email and names carries no userRefId or invitationStatus.
            return HttpContentUtilities.CreateJsonContent(body, true);
        }

        #endregion
    }

    /// <summary>
    /// A request to add Acls to an item and notify the contacts by email
    /// </summary>
    public sealed class WildcatAddContactAclRequest : RestRequest
    {
        private readonly string _itemId;
        private readonly List<WildcatGroupAcl> _groupAcls;
        private readonly List<WildcatUserAcl> _userAcls;
        private readonly string _emailSubject;
        private readonly string _emailBody;

        public WildcatAddContactAclRequest(string itemId, List<WildcatGroupAcl> groupAcls, List<WildcatUserAcl> userAcls,
            string emailSubject, string emailBody, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _itemId = itemId;
            _groupAcls = groupAcls;
            _userAcls = userAcls;
            _emailSubject = emailSubject;
            _emailBody = emailBody;
        }

        #region Private Members

        private const string _basePath = "api/acl";

        #endregion
        #region RestRequest<T> Members

        internal override string Url
        {
            get
            {
                return new UrlQueryBuilder(_basePath).AppendPath(_itemId).Url;
            }
        }
        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        protected override HttpContent CreateContent()
        {
            List<WildcatAclData> aclData = new List<WildcatAclData>();
            if (_groupAcls != null)
            {
                aclData.AddRange(_groupAcls);
            }
            if (_userAcls != null)
            {
                aclData.AddRange(_userAcls);
            }
            // The body nests the merged list beside the email text, for example
            // {"EmailFields":{"subject":"Hi","body":"..."},"aclData":[...]}; a null subject or
            // body is omitted because defaults are ignored.
            var body = new { EmailFields = new { subject = _emailSubject, body = _emailBody }, aclData = aclData};

            return HttpContentUtilities.CreateJsonContent(body , true);
        }

        #endregion
    }

    public abstract class WildcatCheckInRequestBase : RestRequest<JObject>
    {
        #region Construction
        protected WildcatCheckInRequestBase(string fileId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _fileId = fileId;
        }
        #endregion
        #region Private Data

        private readonly string _fileId;

        private const string _basePath = "api/items";
        #endregion
        #region RestRequest<T> Members

        internal override string Url
        {
            // Every subclass uses this address, built from api/items, the file id and "wc" in that
            // order, and converts the reply to a WildcatFile; only the method and body differ.
            get { return new UrlQueryBuilder(_basePath).AppendPath(_fileId).AppendPath("wc").Url; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }

        #endregion
    }

    public sealed class WildcatCheckOutFileRequest : WildcatCheckInRequestBase
    {
        public WildcatCheckOutFileRequest(string fileId, bool createVersion, RestRequestCallbacks callbacks = null)
            : base(fileId, callbacks)
        {
            _createVersion = createVersion;
        }

        #region Private Members
        private readonly bool _createVersion;

        #endregion

        #region RestRequest<T> Members

        /// <summary>
        /// Check-out is a POST; check-in below is a PUT and undo is a DELETE, all on the same
        /// address.
        /// </summary>
        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        protected override HttpContent CreateContent()
        {
            // The flag is sent as the string "true" or "false", not as a JSON boolean, for example
            // {"VersionHistoryCreate":"true"}.
            var body = new { VersionHistoryCreate = _createVersion ? "true" : "false" };

            return HttpContentUtilities.CreateJsonContent(body);
        }

        #endregion

    }

    public sealed class WildcatCheckInFileRequest : WildcatCheckInRequestBase
    {
        public WildcatCheckInFileRequest(string fileId, string checkoutToken, bool createVersion, RestRequestCallbacks callbacks = null)
            : base(fileId, callbacks)
        {
            _checkoutToken = checkoutToken;
            _createVersion = createVersion;
        }

        #region Private Members

        private readonly string _checkoutToken;
        private readonly bool _createVersion;

        #endregion

        #region RestRequest<T> Members

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        protected override HttpContent CreateContent()
        {
            // Defaults are not ignored here, so a null token is still sent as "CheckOutId":null;
            // token "t1" without a version gives
            // {"VersionHistoryCreate":"false","CheckOutId":"t1"}.
            var body = new { VersionHistoryCreate = _createVersion ? "true" : "false", CheckOutId = _checkoutToken };

            return HttpContentUtilities.CreateJsonContent(body);
        }

        #endregion

    }
    /// <summary>
    /// There is no CreateContent override here; the body, if any, comes from the base request.
    /// </summary>
    public sealed class WildcatUndoCheckOutRequest : WildcatCheckInRequestBase
    {
        public WildcatUndoCheckOutRequest(string fileId, RestRequestCallbacks callbacks = null)
            : base(fileId, callbacks)
        {
        }

        #region RestRequest<T> Members

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Delete; }
        }

        #endregion

    }
}
