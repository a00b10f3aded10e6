using System.Runtime.Serialization;


#pragma warning disable 169
#pragma warning disable 649
namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    internal class JsonAccountData : IWildcatAccountData
    {
        /// <summary>
        /// Each field maps to the JSON key of the same name. A key missing from the response leaves
        /// its field, and the matching property, null.
        /// </summary>
        [DataMember]
        private string accountRefId;
        [DataMember]
        private string accountName;
        [DataMember]
        private string description;
        [DataMember]
        private string accountType;
        [DataMember]
        private string ownerEmail;
        [DataMember]
        private string role;

        #region IWildcatAccountData Members

        public string AccountRefId
        {
            get { return accountRefId; }
        }

        public string AccountName
        {
            get { return accountName; }
        }

        public string Description
        {
            get { return description; }
        }

        public string AccountType
        {
            get { return accountType; }
        }

        public string Role
        {
            get { return role; }
        }

        public string OwnerEmail
        {
            get{ return ownerEmail; }
        }
        #endregion

    }
}
#pragma warning restore 169
#pragma warning restore 649
