using System.IO;
using System.Text;
using System.Xml;
using Elnerex.IO.Utilities.Converters;

namespace DraraVan.Connectors
{
    /// <summary>
    /// An item of a list, from a &lt;z:row&gt; entry of the list's items (ows_ID, ows_Title and the description
    /// field, which is Body, Comments or Description by the list's kind). ConvertDescriptionToDescriptionRtf
    /// turns the description into DescriptionRtf.
    /// </summary>
    public class Item : BaseConnector
    {
        public event DraraVanSharePointCallback DescriptionRtfUpdated;

        public string ID { get; }
        public string DescriptionRtf { get; private set; }

        public Item(IActivityReporter activityReporter, List list, XmlNode n) : base(activityReporter, list.Uri)
        {
            Container = list;
            XmlElement r = (XmlElement)n;
            ID = r.GetAttribute("ows_ID");
            mDisplayName = r.GetAttribute("ows_Title");
            foreach (string field in new[] { "ows_Body", "ows_Comments", "ows_Description" })
            {
                if (r.HasAttribute(field))
                {
                    mDescription = r.GetAttribute(field);
                    break;
                }
            }
        }

        /// <summary>
        /// Converts the description (SharePoint's rich text, i.e. HTML) with Elnerex.IO's HTML to RTF converter.
        /// Raises DescriptionRtfUpdated before it returns.
        /// </summary>
        public bool ConvertDescriptionToDescriptionRtf()
        {
            Message = "Convert Description to Rtf";

            initializeCallStates();

            using (var output = new MemoryStream())
            {
                new HTMLToRTFFormatConverter { Input = new MemoryStream(Encoding.UTF8.GetBytes(mDescription ?? "")), Output = output }.Convert();
                DescriptionRtf = Encoding.UTF8.GetString(output.ToArray());
            }

            if (DescriptionRtfUpdated != null)
            {
                DescriptionRtfUpdated(this);
            }
            if (mSuccess)
            {
                Message = cDone;
            }
            return (true);
        }
    }
}
