/*
 * Access-control entries as data contracts. WildcatAclData holds the ACL type and a private
 * permission list that callers only see through a read-only view. WildcatUserAcl and
 * WildcatGroupAcl add the user or group identity. They are built either from service data
 * interfaces or directly by callers, who get the type "USER".
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    public abstract class WildcatAclData
    {
        /// <summary>
        /// Backing list for Permissions; the setter refills this one instance rather than replacing
        /// it.
        /// </summary>
        private List<string> _permissions = new List<string>();

        [DataMember]
        public string AclType { get; set; }

        /// <summary>
        /// The getter returns a read-only wrapper over the live list. The setter copies the items
        /// in, so the caller's collection is not kept, and a null value fails because the setter
        /// enumerates it.
        /// </summary>
        [DataMember]
        public ReadOnlyCollection<string> Permissions
        {
            get
            {
                return _permissions.AsReadOnly();
            }

            set
            {
                _permissions.Clear();

                foreach (var permission in value)
                {
                    _permissions.Add(permission);
                }
            }
        }

        protected WildcatAclData()
        { }

        internal WildcatAclData(string aclType, List<string> permissions)
        {
            AclType = aclType;
            // A null permission list becomes an empty collection, because the setter cannot
            // enumerate null.
            Permissions = permissions == null ? new ReadOnlyCollection<string>(new List<string>()) : permissions.AsReadOnly();
        }

        internal WildcatAclData(IWildcatAclData source) : this(source.AclType, source.Permissions)
        { }

        /// <summary>
        /// The serializer then fills Permissions through its setter, which calls Clear and Add on
        /// the list recreated here.
        /// </summary>
        [OnDeserializing]
        private void OnDeserializing(StreamingContext context)
        {
            // lists need to be reinstantiated since this will not run setters or constructor
            _permissions = new List<string>();
        }
    }

    [DataContract]
    public class WildcatUserAcl : WildcatAclData
    {
        [DataMember]
        public string AccountRole { get; set; }

        [DataMember]
        public string UserRefId { get; set; }

        [DataMember]
        public string ContactRefId { get; set; }

        [DataMember]
        public string InvitationStatus { get; set; }

        [DataMember]
        public string EmailAddress { get; set; }

        [DataMember]
        public string FirstName { get; set; }

        [DataMember]
        public string LastName { get; set; }

        public WildcatUserAcl()
        { }

        /// <summary>
        /// Copies the identity fields from service data after the base constructor has copied the
        /// type and permissions.
        /// </summary>
        internal WildcatUserAcl(IWildcatUserAclData aclData)
            : base(aclData)
        {
            UserRefId = aclData.UserRefId;
            AccountRole = aclData.AccountRole;
            InvitationStatus = InvitationStatus;
            EmailAddress = aclData.EmailAddress;
            FirstName = aclData.FirstName;
            LastName = aclData.LastName;
            InvitationStatus = aclData.InvitationStatus;
        }

        /// <summary>
        /// Builds a user entry identified by its user reference id, with the ACL type fixed to
        /// "USER".
        /// </summary>
        public WildcatUserAcl(string userRefId, string accountRole, List<string> permissions)
            : base("USER", permissions)
        {
            UserRefId = userRefId;
            AccountRole = accountRole;
        }

        /// <summary>
        /// Builds a user entry from an email address and names, without setting UserRefId; the type
        /// is again "USER".
        /// </summary>
        public WildcatUserAcl(
            string emailAddress,
            string accountRole,
            string firstName,
            string lastName,
            List<string> permissions)
            : base("USER", permissions)
        {
            EmailAddress = emailAddress;
            AccountRole = accountRole;
            FirstName = firstName;
            LastName = lastName;
        }
    }

    [DataContract]
    public class WildcatGroupAcl : WildcatAclData
    {
        [DataMember]
        public string AclGroupName { get; set; }

        public WildcatGroupAcl()
        { }

        /// <summary>
        /// Copies the group name after the base constructor copies the type and permissions.
        /// </summary>
        internal WildcatGroupAcl(IWildcatGroupAclData aclData)
            : base(aclData)
        {
            AclGroupName = aclData.AclGroupName;
        }
    }
}
