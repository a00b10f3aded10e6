/*
 * Represents one SharePoint list of a site and reads its schema and views through the Lists and
 * Views web services. The constructor takes the ID, title, description and template number from
 * the list's XML entry. ReadSchema and ReadViews each reset the call state, point a service proxy
 * at the site's _vti_bin endpoint with the stored credentials and proxy, and start an asynchronous
 * call with a fresh Guid as user state. They return false only when starting the call throws. Each
 * completion handler refills its collection, records a failure through failCall, raises its event
 * and then sets Message to Done on success.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using DraraVan.Columns;
using DraraVan.Utilities;
using DraraVan.WSSLists;
using DraraVan.WSSViews;

namespace DraraVan.Connectors
{
    /// <summary>
    /// A list (or library) of a site, built from a &lt;List&gt; entry of the site's list collection. ReadSchema
    /// fetches its definition and fills Columns; ReadViews fetches its views and fills Views.
    /// </summary>
    public class List : BaseConnector
    {
        protected const string cWSSViewsASMX = "_vti_bin/Views.asmx";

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
        public event DraraVanSharePointCallback ReadViewsCompleted;

        public string ID { get; private set; }
        public ListTypes ListType { get; private set; }
        public List<BaseColumn> Columns { get; } = new List<BaseColumn>();
        /// <summary>The display names of the list's views, the default view first as the server gives it.</summary>
        public List<string> Views { get; } = new List<string>();

        /// <summary>The list lives in the site at siteUri, whose services it calls.</summary>
        public List(IActivityReporter activityReporter, LoginTypes loginType, Uri siteUri, XmlNode n) : base(activityReporter, loginType, siteUri)
        {
            // A missing attribute gives a null ID and the type Other; title and description fall
            // back to an empty string.
            ID = attribute(n, "ID");
            mDisplayName = attribute(n, cTitle) ?? "";
            mDescription = attribute(n, cDescription) ?? "";
            ListType = toListType(attribute(n, "ServerTemplate"));
        }

        private static string attribute(XmlNode n, string name)
        {
            // Attributes is null for nodes that are not elements, so the lookup returns null
            // instead of throwing.
            XmlAttribute a = (n.Attributes == null) ? null : n.Attributes[name];
            return (a == null) ? null : a.Value;
        }

        // SharePoint's list template numbers
        private static ListTypes toListType(string serverTemplate)
        {
            // For example, "107" and "171" both map to Tasks; null or any unlisted value gives
            // Other.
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
                // true means only that the call was started; the outcome arrives through
                // ReadSchemaCompleted.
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
                // Cleared first so that a repeated read replaces the columns instead of adding to
                // them. If the call failed, reading e.Result throws and Columns stays empty.
                Columns.Clear();
                // local-name() matches Fields and Field whatever namespace the answer uses.
                foreach (XmlNode f in e.Result.SelectNodes("*[local-name()='Fields']/*[local-name()='Field']"))
                {
                    Columns.Add(new BaseColumn(attribute(f, "Name"), attribute(f, "Type")));
                }
                // Stamped only when the whole schema was read without an exception.
                _lastGetDateTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                failCall(ex);
            }
            // The event fires before Message becomes Done, so handlers should check Success rather
            // than Message.
            if (ReadSchemaCompleted != null)
            {
                ReadSchemaCompleted(this);
            }
            if (mSuccess)
            {
                Message = cDone;
            }
        }

        public bool ReadViews()
        {
            Message = "Read Views";

            initializeCallStates();

            WSSViews.Views v = new WSSViews.Views();
            setAuthentication(v);
            v.Url = mUri + cWSSViewsASMX;
            v.Proxy = generateProxy();
            v.GetViewCollectionCompleted += new GetViewCollectionCompletedEventHandler(callback_GetViewCollectionCompleted);
            try
            {
                // true means only that the call was started; the outcome arrives through
                // ReadViewsCompleted.
                v.GetViewCollectionAsync(ID, getSiteAsyncID());
                return (true);
            }
            catch (Exception ex)
            {
                Logger.LogException(mUri, ex);
                return (false);
            }
            finally
            {
                v.Dispose();
            }
        }

        private void callback_GetViewCollectionCompleted(object sender, GetViewCollectionCompletedEventArgs e)
        {
            try
            {
                // Cleared first so that a repeated read replaces the views; a failed call leaves
                // Views empty.
                Views.Clear();
                foreach (XmlNode v in e.Result.SelectNodes("*[local-name()='View']"))
                {
                    // A View without a DisplayName attribute adds null.
                    Views.Add(attribute(v, "DisplayName"));
                }
            }
            catch (Exception ex)
            {
                failCall(ex);
            }
            if (ReadViewsCompleted != null)
            {
                ReadViewsCompleted(this);
            }
            if (mSuccess)
            {
                Message = cDone;
            }
        }
    }
}
