using System.Xml;

namespace DraraVan.Connectors
{
    /// <summary>
    /// A user of a site, from a &lt;User&gt; entry of a user collection (ID, Name, LoginName, Email, IsSiteAdmin)
    /// or of a login lookup by e-mail (Email, Login, DisplayName). Success tells that the entry names a login.
    /// </summary>
    public class Member : BaseConnector
    {
        public string ID { get; }
        public string LoginName { get; }
        public string Email { get; }
        public bool IsSiteAdmin { get; }

        public Member(IActivityReporter activityReporter, Site site, XmlNode n) : base(activityReporter, site.Uri)
        {
            Container = site;
            mSuccess = false;
            if (n.NodeType != XmlNodeType.Element || n.LocalName != "User")
                return;
            XmlElement u = (XmlElement)n;
            ID = u.GetAttribute("ID");
            mDisplayName = u.HasAttribute("Name") ? u.GetAttribute("Name") : u.GetAttribute("DisplayName");
            LoginName = u.HasAttribute("LoginName") ? u.GetAttribute("LoginName") : u.GetAttribute("Login");
            Email = u.GetAttribute("Email");
            IsSiteAdmin = u.GetAttribute("IsSiteAdmin") == "True";
            mSuccess = LoginName.Length > 0;
        }
    }
}
