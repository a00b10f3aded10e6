using System.Runtime.Serialization;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient
{
    // This object represents a Wildcat User object.
    [DataContract]
    public class WildcatUser
    {
        #region Public Constructor

        /// <summary>
        /// Parameterless constructor so the data contract serializer and callers can create an
        /// empty user.
        /// </summary>
        public WildcatUser()
        {
        }

        #endregion // Public Constructor

        #region Internal Constructor

        // Creates a WildcatUser object from a json user object.
        internal WildcatUser(IWildcatUserData userData)
        {
            // Copies every field once; later changes to userData are not reflected here.
            UserRefId = userData.UserRefId;
            EmailAddress = userData.EmailAddress;
            DisplayName = userData.DisplayName;
            FirstName = userData.FirstName;
            LastName = userData.LastName;
            UserStatus = userData.UserStatus;
        }

        // Creates a WildcatUser object from a JSON user object of the service.
        internal WildcatUser(JObject jObject)
        {
            UserRefId = (string)jObject["userRefId"];
            EmailAddress = (string)jObject["emailAddress"];
            DisplayName = (string)jObject["displayName"];
            FirstName = (string)jObject["firstName"];
            LastName = (string)jObject["lastName"];
            UserStatus = (string)jObject["userStatus"];
        }

        #endregion // Internal Constructor

        #region Public Properties

        // The user’s display name - derived from users first name, last name, and email address.
        [DataMember]
        public string DisplayName { get; set; }

        // Email address of the user.
        [DataMember]
        public string EmailAddress { get; set; }

        // Id of the user.
        [DataMember]
        public string UserRefId { get; set; }

        /// <summary>
        /// The attribute placement before the comment still applies it to FirstName.
        /// </summary>
        [DataMember]
        // Users first name.
        public string FirstName { get; set; }

        // Users last name.
        [DataMember]
        public string LastName { get; set; }

        // The users status.  Possible value “ACTIVE”, “INACTIVE”, and “DELETED”
        [DataMember]
        public string UserStatus { get; set; }

        #endregion // Public Properties
    }
}
