/*
 * Data contract types that the data contract serializer fills from the service's JSON user
 * records. Each value sits in a private field marked DataMember and is exposed through a read-only
 * property that implements an IWildcat interface. JsonAccountUserData inherits the user fields and
 * adds account-level ones. JsonConnectResponseData inherits the same user fields and adds a
 * session id and the list of accounts.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    internal class JsonUserData : IWildcatUserData
    {
        /// <summary>
        /// None of these DataMember attributes sets a Name, so each field's own name is the JSON
        /// key it binds to; renaming a field changes which key fills it.
        /// </summary>
        [DataMember]
        private string displayName;

        [DataMember]
        private string firstName;

        [DataMember]
        private string lastName;

        [DataMember]
        private string emailAddress;

        [DataMember]
        private string userRefId;

        [DataMember]
        private string userStatus;

        /// <summary>
        /// The properties only read the fields; nothing in these classes sets a value after
        /// deserialization.
        /// </summary>
        public string DisplayName { get { return displayName; } }
        public string EmailAddress { get { return emailAddress; } }
        public string UserRefId { get { return userRefId; } }
        public string FirstName { get { return firstName; } }
        public string LastName { get { return lastName; } }
        public string UserStatus { get { return userStatus; } }
    }

    [DataContract]
    internal class JsonAccountUserData : JsonUserData, IWildcatAccountUserData
    {
        [DataMember]
        private string invitationStatus;

        [DataMember]
        private string accountRole;

        [DataMember]
        private string accountUserStatus;

        [DataMember]
        private string userType;

        public string InvitationStatus { get { return invitationStatus; } }
        public string AccountRole { get { return accountRole; } }
        public string AccountUserStatus { get { return accountUserStatus; } }
        public string UserType { get { return userType; } }
    }

    [DataContract]
    internal class JsonConnectResponseData : JsonUserData
    {
        [DataMember]
        private string mjSessionId;
        /// <summary>
        /// The serializer does not run constructors, so this list is null when the key is absent
        /// and is never created here.
        /// </summary>
        [DataMember]
        private List<JsonAccountData> accounts;

        public string MjSessionId { get { return mjSessionId; } }
        public List<JsonAccountData> Accounts { get { return accounts; } }
    }

}
