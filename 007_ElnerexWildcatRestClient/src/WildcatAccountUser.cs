namespace Elnerex.Wildcat.RestClient
{
    // This object represents a Wildcat account user object.
    public class WildcatAccountUser : WildcatUser
    {
        #region Internal Constructor

        // Creates a WildcatAccountUser object from a json account user object.
        internal WildcatAccountUser(IWildcatAccountUserData userData)
            : base(userData)
        {
            // The base constructor has already copied the shared user fields before these
            // account-specific ones.
            InvitationStatus = userData.InvitationStatus;
            AccountRole = userData.AccountRole;
            AccountUserStatus = userData.AccountUserStatus;
            UserType = userData.UserType;
        }

        // Creates a WildcatAccountUser object from a JSON account user object of the service.
        internal WildcatAccountUser(Newtonsoft.Json.Linq.JObject jObject)
            : base(jObject)
        {
            InvitationStatus = (string)jObject["invitationStatus"];
            AccountRole = (string)jObject["accountRole"];
            AccountUserStatus = (string)jObject["accountUserStatus"];
            UserType = (string)jObject["userType"];
        }

        #endregion // Internal Constructor

        #region Public Properties

        // Indicates the status of the users invitation.  Possible values: “ACCEPTED”, “DECLINED”, “PENDING”
        public string InvitationStatus { get; internal set; }

        // Role of the user on the account.  Possible values: “ADMINISTRATOR”, “CONTRIBUTOR”, “READER”, "ANALYTICS_ADMIN"
        public string AccountRole { get; internal set; }

        // The users account status.
        public string AccountUserStatus { get; internal set; }

        // The type of user (standard vs. external).  Possible values: “STANDARD”, “EXTERNAL”
        public string UserType { get; internal set; }

        #endregion // Public Properties
    }
}
