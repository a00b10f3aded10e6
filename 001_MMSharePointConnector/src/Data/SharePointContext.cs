/*
 * Describes one SharePoint location, from server and site down to list, view, folder and item, as
 * strings that survive serialization. It also carries transient collections and a site/list/view
 * selection, which are marked non-serialized. Constructors fill it from an O365Comm list, site or
 * search result, or from a DraraVan connector. The O365Comm constructors catch and log any
 * exception and keep whatever fields were set before the failure. Clone copies only the persisted
 * strings, and ToString renders the whole state as text.
 */
using System;
using System.Collections.Generic;
using O365Comm.Utilities;
using MMSharePointConnector;
using O365Comm.Connectors;
using static O365Comm.Connectors.List;

namespace MMSharePointConnector.Data
{
    /// <summary>
    /// Context data for a SharePoint location.
    /// </summary>
    [Serializable()]
    public class SharePointContext : ICloneable
    {
        #region Private Members

        /// <summary>
        /// Everything from here down to the string fields is skipped by serialization and dropped
        /// by Clone. Code that reads these fields after either step must expect null, or the
        /// default list type.
        /// </summary>
        [NonSerialized()]
        private List.ListTypes _listType;
        [NonSerialized()]
        private SPSiteListView _siteListView;
        [NonSerialized()]
        private SortedList <string, SPPartialSiteInfo> _siteInfos = new SortedList<string, SPPartialSiteInfo>();
        [NonSerialized()]
        private List<String> _availableSiteUrls = new List<String>();
        [NonSerialized()]
        private List<SPSiteListView> _siteListViews = new List<SPSiteListView>();
        [NonSerialized()]
        private List<List.ListTypes> _availableTypes = new List<List.ListTypes>();

        private string _server = "";
        private string _siteName = "";
        private string _siteURL = "";
        /// <summary>
        /// No constructor fills _siteID; it changes only through the SiteID property.
        /// </summary>
        private string _siteID = "";
        private string _siteIDTree = "";
        private string _listID = "";
        private string _listURL = "";
        private string _listName = "";
        private string _viewName = "";
        private string _folderPath = "";
        private string _itemID = "";
        private string _itemName = "";
        private string _propertyName = "";

        #endregion // Private Members

        public SharePointContext()
        {
        }

        public SharePointContext(List spList)
        {
            try
            {
                if (spList != null)
                {
                    // Steps run in order, so an exception midway keeps the fields already
                    // assigned. For example, a failure in BuildSiteIDTreePath leaves server, site
                    // name, site URL and the selection set, but list ID, name, type and URL empty.
                    _server = SPUtils.GetServerDisplayName(spList);
                    _siteName = spList.Container.DisplayName;
                    _siteURL = SPUtils.GetSiteUriString(spList.Container as Site);
                    // The selection built here carries the list but no view ID.
                    _siteListView = new SPSiteListView(spList);
                    // BuildSiteIDTreePath receives the _siteInfos collection exposed by SiteInfos,
                    // together with the grouping tree delimiter.
                    _siteIDTree = SPUtils.BuildSiteIDTreePath(spList, GroupingManager.TreeDelim, _siteInfos);
                    _listID = spList.ID;
                    _listName = spList.DisplayName;

                    _listType = SPUtils.GetListType(spList);
                    _listURL = (spList).Uri.ToString();
                }
            }
            catch (Exception e)
            {
            	Logging.LogException(e);
            }
        }

        public SharePointContext(Site spSite)
        {
            try
            {
                if (spSite != null)
                {
                    _server = SPUtils.GetServerDisplayName(spSite);
                    _siteName = spSite.DisplayName;
                    _siteURL = SPUtils.GetSiteUriString(spSite);
                    // Only site-level fields are set; the list fields stay empty and the list type
                    // stays at its default.
                    _siteIDTree = SPUtils.BuildSiteIDTreePath(spSite, GroupingManager.TreeDelim, _siteInfos);
                }
            }
            catch (Exception e)
            {
            	Logging.LogException(e);
            }
        }

        public SharePointContext(SPSiteSearchResults spSearchResults)
        {
            try
            {
                if (spSearchResults != null)
                {
                    _server = SPUtils.GetServerDisplayName(spSearchResults.SPSite);
                    _siteName = spSearchResults.SPSite.DisplayName;
                    _siteURL = SPUtils.GetSiteUriString(spSearchResults.SPSite);
                    // Unlike the list and site constructors, the tree field here holds the site's
                    // URI string instead of a built ID path, and SiteInfos stays empty.
                    _siteIDTree = (spSearchResults.SPSite).Uri.ToString();
                }
            }
            catch (Exception e)
            {
            	Logging.LogException(e);
            }
        }

        /// <summary>
        /// The context of a DraraVan site or list (the older commands read them over SharePoint's SOAP services).
        /// </summary>
        public SharePointContext(DraraVan.Connectors.BaseConnector spConnector)
        {
            // Unlike the O365Comm constructors, this one has no try/catch. If the connector is a
            // DraraVan list, its container supplies the site fields; otherwise the connector
            // itself is treated as the site. A null connector leaves every field at its default.
            DraraVan.Connectors.List spList = spConnector as DraraVan.Connectors.List;
            DraraVan.Connectors.BaseConnector spSite = (spList != null) ? spList.Container : spConnector;
            if (spSite != null)
            {
                // Server is the URI host name here, not the display name the O365Comm constructors
                // get from SPUtils.
                _server = spSite.Uri.Host;
                _siteName = spSite.DisplayName;
                _siteURL = spSite.Uri.AbsoluteUri;
            }
            if (spList != null)
            {
                _listID = spList.ID;
                _listName = spList.DisplayName;
            }
        }

        /// <summary>
        /// The site infos created from an O365Comm site tree.
        /// </summary>
        public SortedList<string, SPPartialSiteInfo> SiteInfos
        {
            // The getter hands out the collection itself, so callers change its contents rather
            // than replacing it; on a clone it is null.
            get { return _siteInfos; }
        }

        public string Server
        {
          get { return _server; }
          set { _server = value; }
        }
        public string SiteName
        {
          get { return _siteName; }
          set { _siteName = value; }
        }
        public string SiteURL
        {
          get { return _siteURL; }
          set { _siteURL = value; }
        }
        public string SiteID
        {
          get { return _siteID; }
          set { _siteID = value; }
        }
        public string SiteIDTree
        {
          get { return _siteIDTree; }
          set { _siteIDTree = value; }
        }
        public string ListID
        {
          get { return _listID; }
          set { _listID = value; }
        }
        public string ListName
        {
          get { return _listName; }
          set { _listName = value; }
        }
        public string ListURL
        {
          get { return _listURL; }
          set { _listURL = value; }
        }
        public SPSiteListView SiteListView
        {
            get { return _siteListView; }
            set
            {
                // Assigning a selection also overwrites SiteURL and ListID with values copied from
                // it. List name, list URL and view name are left unchanged, and later changes to
                // the selection do not flow back into these copies.
                _siteListView = value;
                _siteURL = _siteListView.SiteUrl;
                _listID = _siteListView.ListID;
            }
        }
        public List.ListTypes ListType
        {
          get { return _listType; }
          set { _listType = value; }
        }
        public string ItemName
        {
          get { return _itemName; }
          set { _itemName = value; }
        }
        public string ItemID
        {
          get { return _itemID; }
          set { _itemID = value; }
        }
        public string PropertyName
        {
          get { return _propertyName; }
          set { _propertyName = value; }
        }
        public string FolderPath
        {
          get { return _folderPath; }
          set { _folderPath = value; }
        }
        public string ViewName
        {
          get { return _viewName; }
          set { _viewName = value; }
        }

        /// <summary>
        /// A list of available site URLs.
        /// </summary>
        public List<String> AvailableSiteUrls
        {
          get { return _availableSiteUrls; }
          set { _availableSiteUrls = value; }
        }

        /// <summary>
        /// A list of site/list/view combinations that enabled Dynamic Function (typically used as a context for Dynamic Property).
        /// </summary>
        public List<SPSiteListView> SiteListViews
        {
            get { return _siteListViews; }
            set { _siteListViews = value; }
        }

        /// <summary>
        /// Types corresponding to the views of one or more lists.
        /// </summary>
        public List<List.ListTypes> AvailableTypes
        {
          get { return _availableTypes; }
          set { _availableTypes = value; }
        }

        /// <summary>
        /// When _siteListView or the collections are null (the default constructor, the site and
        /// search-result constructors, a clone, or after deserialization), they are shown as empty.
        /// </summary>
        public override string ToString()
        {
            SimpleTextBuilder stb = new SimpleTextBuilder();
            stb.addTextLine("SITEURLS:", 1);
            foreach (String url in _availableSiteUrls ?? new List<String>())
                stb.addTextLine(url, 1, 5);
            stb.addTextLine("LISTIDS:", 1);
            foreach (SPSiteListView siteListView in _siteListViews ?? new List<SPSiteListView>())
                stb.addTextLine(siteListView.ListID, 1, 5);
            stb.addTextLine("Server: " + _server, 1);
            stb.addTextLine("SiteName: " + _siteName, 1);
            stb.addTextLine("SiteURL: " + _siteURL, 1);
            stb.addTextLine("SiteID: " + _siteID, 1);
            stb.addTextLine("SiteIDTree: " + _siteIDTree, 1);
            // The selection prints as its site URL and list ID joined by a colon, or as nothing
            // when unset.
            stb.addTextLine("SiteListView: " + (_siteListView != null ? _siteListView.SiteUrl + ":" + _siteListView.ListID : ""), 1);
            stb.addTextLine("ListURL: " + _listURL, 1);
            stb.addTextLine("ListName: " + _listName, 1);
            stb.addTextLine("ItemID: " + _itemID, 1);
            stb.addTextLine("ItemName: " + _itemName, 1);
            stb.addTextLine("ViewName: " + _viewName, 1);
            // The enum's name is printed; for contexts built without a list it is the enum
            // default.
            stb.addTextLine("ListType: " + _listType.ToString(), 1);

            return stb.ToString();
        }

        #region ICloneable Members

        public object Clone()
        {
            object clone = null;
            try
            {
                // the persisted state consists of immutable strings, so a member-wise copy is a deep copy;
                // transient state is not carried over
                SharePointContext copy = (SharePointContext)MemberwiseClone();
                // The list type is reset too, so a clone reports the enum default even when the
                // source was built from a list.
                copy._listType = default(List.ListTypes);
                copy._siteListView = null;
                copy._siteInfos = null;
                copy._availableSiteUrls = null;
                copy._siteListViews = null;
                copy._availableTypes = null;
                clone = copy;
            }
            catch (Exception e)
            {
            	Logging.LogException(e);
            	// If copying throws, the exception is logged and an empty context is returned, so
            	// the caller always gets a non-null object.
            	clone = new SharePointContext();
            }
            return clone;
        }

        #endregion
    }
}
