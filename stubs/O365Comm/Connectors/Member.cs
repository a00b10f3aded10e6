// Stand-in for O365Comm (the SharePoint client library 001 calls): site members and groups.
namespace O365Comm.Connectors
{
    public class Member
    {
        internal Member(string id, string displayName, string email, string login)
        {
            ID = id;
            DisplayName = displayName ?? string.Empty;
            Email = email ?? string.Empty;
            LoginName = login ?? string.Empty;
        }

        public string ID { get; }
        public string DisplayName { get; }
        public string Email { get; }
        public string LoginName { get; }

        public override string ToString() { return DisplayName; }
    }

    public class Group : Member
    {
        internal Group(string id, string displayName) : base(id, displayName, null, null) { }
    }
}
