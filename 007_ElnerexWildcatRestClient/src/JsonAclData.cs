/*
 * Holds one access-control entry read from JSON, which describes either a user or a group. The
 * same object implements the user, group and common interfaces. UserAclData and GroupAclData
 * return it under the matching view only when aclType names that kind, so callers branch on
 * whichever of the two is non-null.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;


#pragma warning disable 169
#pragma warning disable 649
namespace Elnerex.Wildcat.RestClient
{
	[DataContract]
    internal class JsonAclData : IWildcatUserAclData, IWildcatGroupAclData, IWildcatAclData
    {
        /// <summary>
        /// The view properties below compare this value with exact, case-sensitive string equality.
        /// </summary>
        [DataMember]
        private string aclType;

        [DataMember]
        private string aclGroupName;

        [DataMember]
        private string userRefId;
        [DataMember]
        private string accountRole;
        [DataMember]
        private string invitationStatus;
        [DataMember]
        private string emailAddress;
        [DataMember]
        private string firstName;
        [DataMember]
        private string lastName;
        /// <summary>
        /// Null when the JSON has no permissions key. Otherwise the deserialized list itself is
        /// returned, so every caller shares and can alter the same instance.
        /// </summary>
        [DataMember]
        private List<string> permissions;

        #region IWildcatUserAclData Members

        public IWildcatUserAclData UserAclData
        {
            // Returns this only for "USER"; "user", "GROUP", any other value or a missing aclType
            // all give null.
            get { return (aclType == "USER" ? this : null); }
        }

        public IWildcatGroupAclData GroupAclData
        {
            get { return (aclType == "GROUP" ? this : null); }
        }

        #endregion

        #region IWildcatAclData Members

        public string AclType
        {
            get { return aclType; }
        }

        public string AclGroupName
        {
            get { return aclGroupName; }
        }

        #endregion

        #region IWildcatUserAclData Members

        public string AccountRole
        {
            get { return accountRole; }
        }

        public string UserRefId
        {
            get { return userRefId; }
        }

        public string InvitationStatus
        {
            get { return invitationStatus; }
        }

        public string EmailAddress
        {
            get { return emailAddress; }
        }

        public string FirstName
        {
            get { return firstName; }
        }

        public string LastName
        {
            get { return lastName; }
        }

        public List<string> Permissions
        {
            get { return permissions; }
        }

        #endregion
    }
}
#pragma warning restore 169
#pragma warning restore 649
