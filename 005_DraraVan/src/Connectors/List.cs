using System;
using System.Collections.Generic;
using System.Net;
using System.Xml;

using DraraVan.Columns;
using DraraVan.Utilities;
using DraraVan.WSSLists;

namespace DraraVan.Connectors
{
    /// <summary>
    /// A list (or library) of a site, built from a &lt;List&gt; entry of the site's list collection. ReadSchema
    /// fetches its definition and fills Columns.
    /// </summary>
    public class List : BaseConnector
    {
        public enum ListTypes
        {
            Any,
            GenericList,
            DocumentLibrary,
            Announcements,
            Contacts,
            Events,
            Tasks,
            DiscussionBoard,
            Issues,
            Other
        }

        public event DraraVanSharePointCallback ReadSchemaCompleted;

        public string ID { get; private set; }
        public ListTypes ListType { get; private set; }
        public List<BaseColumn> Columns { get; } = new List<BaseColumn>();

        /// <summary>The list lives in the site at siteUri, whose services it calls.</summary>
        public List(IActivityReporter activityReporter, LoginTypes loginType, Uri siteUri, XmlNode n) : base(activityReporter, loginType, siteUri)
        {
            ID = attribute(n, "ID");
            mDisplayName = attribute(n, cTitle) ?? "";
            mDescription = attribute(n, cDescription) ?? "";
            ListType = toListType(attribute(n, "ServerTemplate"));
        }

        private static string attribute(XmlNode n, string name)
        {
            XmlAttribute a = (n.Attributes == null) ? null : n.Attributes[name];
            return (a == null) ? null : a.Value;
        }

        // SharePoint's list template numbers
        private static ListTypes toListType(string serverTemplate)
        {
            switch (serverTemplate)
            {
                case "100": return ListTypes.GenericList;
                case "101": return ListTypes.DocumentLibrary;
                case "104": return ListTypes.Announcements;
                case "105": return ListTypes.Contacts;
                case "106": return ListTypes.Events;
                case "107":
                case "171": return ListTypes.Tasks;
                case "108": return ListTypes.DiscussionBoard;
                case "1100": return ListTypes.Issues;
                default: return ListTypes.Other;
            }
        }

        public bool ReadSchema()
        {
            Message = "Read Schema";

            initializeCallStates();

            Lists l = new Lists();
            setAuthentication(l);
            l.Url = mUri + cWSSListsASMX;
            l.Proxy = generateProxy();
            l.GetListCompleted += new GetListCompletedEventHandler(callback_GetListCompleted);
            try
            {
                l.GetListAsync(ID, getSiteAsyncID());
                return (true);
            }
            catch (Exception ex)
            {
                Logger.LogException(mUri, ex);
                return (false);
            }
            finally
            {
                l.Dispose();
            }
        }

        private void callback_GetListCompleted(object sender, GetListCompletedEventArgs e)
        {
            try
            {
                Columns.Clear();
                foreach (XmlNode f in e.Result.SelectNodes("*[local-name()='Fields']/*[local-name()='Field']"))
                {
                    Columns.Add(new BaseColumn(attribute(f, "Name"), attribute(f, "Type")));
                }
                _lastGetDateTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                mSuccess = false;
                if (ex.InnerException is WebException)
                {
                    Message = ex.InnerException.Message;
                    Logger.LogException(ex.InnerException);
                    if (IsNotAuthorizedException(ex.InnerException as WebException))
                    {
                        mIsAuthorized = false;
                    }
                }
                else
                {
                    Message = ex.Message;
                    Logger.LogException(mUri, ex);
                }
            }
            if (ReadSchemaCompleted != null)
            {
                ReadSchemaCompleted(this);
            }
            if (mSuccess)
            {
                Message = cDone;
            }
        }
    }
}
