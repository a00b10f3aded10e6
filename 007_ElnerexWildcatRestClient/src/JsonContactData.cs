/*
 * Holds one contact read from JSON by DataContractJsonSerializer and exposes its four fields
 * through read-only IWildcatContact properties. A key absent from the JSON leaves its property
 * null.
 */
using System.Runtime.Serialization;


#pragma warning disable 169
#pragma warning disable 649
namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    internal class JsonContactData : IWildcatContact
    {
        /// <summary>
        /// Field names must match the JSON keys exactly, because DataMember without a Name uses the
        /// field name.
        /// </summary>
        [DataMember]
        private string contactRefId;
        [DataMember]
        private string firstName;
        [DataMember]
        private string lastName;
        [DataMember]
        private string primaryEmailAddress;
        #region IWildcatContact Members

        public string ContactRefId
        {
            get { return contactRefId; }
        }

        public string PrimaryEmailAddress
        {
            get { return primaryEmailAddress; }
        }

        public string FirstName
        {
            get { return firstName; }
        }

        public string LastName
        {
            get { return lastName; }
        }

        #endregion

    }
}
#pragma warning restore 169
#pragma warning restore 649
