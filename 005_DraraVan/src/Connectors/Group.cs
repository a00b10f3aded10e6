/*
 * Builds one group of a site from an XML node of the site's group listing.
 */
using System.Xml;

namespace DraraVan.Connectors
{
    /// <summary>A SharePoint group of a site, from a &lt;Group&gt; entry (ID, Name, Description).</summary>
    public class Group : BaseConnector
    {
        public string ID { get; }

        public Group(IActivityReporter activityReporter, Site site, XmlNode n) : base(activityReporter, site.Uri)
        {
            Container = site;
            // Success stays false for a node that is not a Group element or has an empty Name; for
            // example, <Group ID="5" Name=""/> gives false.
            mSuccess = false;
            if (n.NodeType != XmlNodeType.Element || n.LocalName != "Group")
                return;
            XmlElement g = (XmlElement)n;
            ID = g.GetAttribute("ID");
            mDisplayName = g.GetAttribute("Name");
            mDescription = g.GetAttribute("Description");
            mSuccess = mDisplayName.Length > 0;
        }
    }
}
