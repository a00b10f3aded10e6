using System.Collections.Generic;
using System.IO;

namespace MindManagerViewer
{
    public enum BrowserLinkType
    {
        HyperLink,
        Attachment
    }

    /// <summary>
    /// One address the viewer can show: a topic's hyperlink or a downloaded attachment.
    /// </summary>
    public class BrowserLink
    {
        public BrowserLink(string url, string name, BrowserLinkType type, string documentGuid, string topicGuid)
            : this(url, name, type, documentGuid, topicGuid, -1, -1, null)
        {
        }

        public BrowserLink(string url, string name, BrowserLinkType type, string documentGuid, string topicGuid,
            int numberInBrowser, int numberInVisited, string linkGuid)
        {
            Url = url;
            Name = name;
            Type = type;
            DocumentGuid = documentGuid;
            TopicGuid = topicGuid;
            NumberInBrowser = numberInBrowser;
            NumberInVisited = numberInVisited;
            LinkGuid = linkGuid;
        }

        public string Url { get; }
        public string Name { get; }
        public BrowserLinkType Type { get; }
        public string DocumentGuid { get; }
        public string TopicGuid { get; }
        /// <summary>Position in the list of the selected topic's links (-1: none).</summary>
        public int NumberInBrowser { get; }
        /// <summary>Position in the pane's visited links (-1: not visited yet).</summary>
        public int NumberInVisited { get; set; }
        /// <summary>The attachment's GUID; null for a hyperlink.</summary>
        public string LinkGuid { get; }
    }

    /// <summary>
    /// The links of the selected topic, in the order they were added.
    /// </summary>
    public class BrowserLinksList
    {
        private readonly List<BrowserLink> _links = new List<BrowserLink>();

        public BrowserLink[] GetAllLinks()
        {
            return _links.ToArray();
        }

        public void AddBrowserLink(BrowserLink link)
        {
            _links.Add(link);
        }

        public void RemoveAllBrowserLinks()
        {
            _links.Clear();
        }

        /// <summary>
        /// The name a link is found by: a hyperlink's whole address, an attachment's file name.
        /// </summary>
        public static string GetBrowserLinkNameFromURL(BrowserLinkType type, string url)
        {
            if (type == BrowserLinkType.Attachment)
                return Path.GetFileName(url.Replace('\\', '/'));
            return url;
        }
    }
}
