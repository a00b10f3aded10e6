/*
 * Identifies SharePoint views, and a site, list and view selection that can be serialized.
 * SPViewOption holds a view's ID and display name, which are read-only after construction, plus a
 * settable initial-selection flag. SPSiteListView ties a site connection to a list ID and a view
 * ID. It compares selections by IDs, connection and field mappings, and clones them with copied
 * mappings. It also offers static lookups over a list of selections by site URL or list ID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using O365Comm.Connectors;

namespace MMSharePointConnector.Data
{
    /// <summary>
    /// An option, or grouped sets of options, that can be passed in from the interop API to the SiteConnector to control
    /// its behavior.
    /// </summary>
    public class SPViewOption
    {
        public bool IsInitialSelection {get; set;} = false;
        public string ViewID { get { return _viewID; } }
        public string ViewDisplayName { get { return _viewDisplayName; } }

        #region Private Members

        private string _viewID = string.Empty;
        private string _viewDisplayName = string.Empty;

        #endregion // Private Members

        public SPViewOption(string viewID, string viewDisplayName)
        {
            _viewID = viewID;
            _viewDisplayName = viewDisplayName;
        }

        /// <summary>
        /// A null view yields empty strings for both ID and display name rather than nulls.
        /// </summary>
        public SPViewOption(View view) 
        {
            _viewID = view?.ID ?? string.Empty;
            _viewDisplayName = view?.DisplayName ?? string.Empty;
        }
    }

    [Serializable()]
    public class SPSiteListView : IEquatable<SPSiteListView>
    {
        #region Private Members

        /// <summary>
        /// Every instance starts with its own new connection object, so the parameterless and
        /// string-only constructors still have a non-null connection. Only the three-argument
        /// constructor or the setter can replace it, and either can set it to null.
        /// </summary>
        private SiteConnections.SPSiteConnection _siteConnection = new SiteConnections.SPSiteConnection();
        private string _listID = string.Empty;
        private string _viewID = string.Empty;
        private string _listDisplayName = string.Empty;
        private string _viewDisplayName = string.Empty;

        #endregion // Private Members

        public SPSiteListView() { }

        public SPSiteListView(string listID, string listDisplayName, string viewID, string viewDisplayName)
        {
            _listID = listID;
            _listDisplayName = listDisplayName;
            _viewID = viewID;
            _viewDisplayName = viewDisplayName;
        }

        /// <summary>
        /// Takes the connection registered for the URL of the list's container site, and the list's
        /// ID and name. The view stays empty, so IsComplete is false until ViewID is set.
        /// </summary>
        public SPSiteListView(List spList)
        {
            _siteConnection = SiteConnections.AppSiteConnections.Connections.GetSiteConnectionByUrl(SPUtils.GetSiteUriString(spList.Container as Site));
            _listID = spList.ID;
            _listDisplayName = spList.DisplayName;

        }


        public SPSiteListView(SiteConnections.SPSiteConnection siteConnection, string listID, string viewID)
        {
            _siteConnection = siteConnection;
            _listID = listID;
            _viewID = viewID;
        }

        /// <summary>
        /// True only when a connection is present and both IDs are non-blank; display names and
        /// field mappings are not checked.
        /// </summary>
        public bool IsComplete()
        {
            return _siteConnection != null && !Utils.IsBlank(_listID) && !Utils.IsBlank(_viewID);
        }

        /// <summary>
        /// The site context is typically an instance, but can be empty to indicate any site.
        /// </summary>
        public SiteConnections.SPSiteConnection SiteConnection
        {
            get { return _siteConnection; }
            set { _siteConnection = value; }
        }

        /// <summary>
        /// The site URL is stored as a separate read-only property to maintain binary compatibility with previous versions of MM-SPC, 
        /// but the underlying data tied to this property is the Site Context.
        /// </summary>
        public string SiteUrl
        {
            get { return _siteConnection.SiteUrl; }
        }

        /// <summary>
        /// <remarks>Do not cache values of the ListID, as they may be reset for various reasons.  Access the value from directly from the
        /// property.</remarks>
        /// </summary>
        public string ListID
        {
            get {return _listID;}
            set { _listID = value; }
        }

        /// <summary>
        /// <remarks>Do not cache values of the ViewID, as they may be reset for various reasons.  Access the value from directly from the
        /// property.</remarks>
        /// </summary>
        public string ViewID
        {
            get { return _viewID; }
            set { _viewID = value; }
        }

        public string ListDisplayName
        {
            get { return _listDisplayName; }
            set { _listDisplayName = value; }
        }

        public string ViewDisplayName
        {
            get { return _viewDisplayName; }
            set { _viewDisplayName = value; }
        }

        [System.Xml.Serialization.XmlIgnore()]
        public List<SPFieldMapping> FieldMappings { get; set; }

        #region IEquatable Members

        public bool Equals(SPSiteListView other)
        {
            // Display names are left out of equality. IDs are compared through
            // SPUtils.AreIdsEqual, connections must both be null or be equal, and field mappings
            // are compared with EnumerableEqualityUtilities.
            return this == other || (other != null && SPUtils.AreIdsEqual(ListID, other.ListID) && SPUtils.AreIdsEqual(ViewID, other.ViewID)
                && (SiteConnection?.Equals(other.SiteConnection) ?? other.SiteConnection == null)
                && Elnerex.EnumerableEqualityUtilities.Equals(FieldMappings, other.FieldMappings));
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as SPSiteListView);
        }

        public override int GetHashCode()
        {
            // Only the two IDs feed the hash, so selections that differ only in connection or
            // field mappings share a hash code and are told apart by Equals.
            return HashCode.Combine(ListID, ViewID);
        }

        #endregion // IEquatable Members

        public SPSiteListView Clone()
        {
            // The clone receives the same connection reference. Display names are copied, and each
            // field mapping is cloned through its own Clone.
            var clone = new SPSiteListView(this.SiteConnection, this.ListID, this.ViewID)
            {
                ListDisplayName = this.ListDisplayName,
                ViewDisplayName = this.ViewDisplayName,
            };

            // A null FieldMappings becomes an empty list in the clone, so the clone never has null
            // mappings.
            IEnumerable<SPFieldMapping> fieldMappings = FieldMappings?.Select(fm => fm.Clone()) ?? Array.Empty<SPFieldMapping>();
            clone.FieldMappings = new List<SPFieldMapping>(fieldMappings);
            return clone;
        }

        /// <summary>
        /// Resets only the list half; the view ID, view name and connection stay as they are.
        /// </summary>
        public void ClearList()
        {
            ListID = string.Empty;
            ListDisplayName = string.Empty;
        }

        /// <summary>
        /// Resets only the view half, leaving the list fields and connection intact.
        /// </summary>
        public void ClearView()
        {
            ViewID = string.Empty;
            ViewDisplayName = string.Empty;
        }

        public static bool IncludesSite(List<SPSiteListView> siteListViews, string siteURL)
        {
            bool returnVal = false;

            foreach (SPSiteListView siteListView in siteListViews)
            {
                // Each entry's connection is resolved to a site through SPUtils with the error
                // sub-reporter, formatted as a URI string and compared by exact string equality.
                // The loop stops at the first match, and an empty list gives false.
                if (SPUtils.GetSiteUriString(SPUtils.GetTWSSSite(MMSharePointConnector.ErrorsAndReporting.TWSSLogReporter.SubReporter, siteListView.SiteConnection)) == siteURL)
                {
                    returnVal = true;
                    break;
                }
            }
            return returnVal;
        }

        public static bool IncludesSPList(List<SPSiteListView> siteListViews, string listID)
        {
            bool returnVal = false;

            foreach (SPSiteListView siteListView in siteListViews)
            {
                // Matches on list ID alone, whatever the site or view.
                if (SPUtils.AreIdsEqual(siteListView.ListID, listID))
                { 
                    returnVal = true;
                    break;
                }

            }

            return returnVal;
        }

        /// <summary>
        /// Deferred iterator: nothing runs until the result is enumerated. Each tuple is (view
        /// display name, view ID) in that order, and entries for the list with a null or empty
        /// ViewID are skipped.
        /// </summary>
        public static IEnumerable<(string, string)> GetSPListViewsInfo(List<SPSiteListView> siteListViews, string listID)
        {

            foreach (SPSiteListView siteListView in siteListViews)
            {
                if (SPUtils.AreIdsEqual(siteListView.ListID, listID) && !string.IsNullOrEmpty(siteListView.ViewID))
                {
                    yield return (siteListView.ViewDisplayName, siteListView.ViewID);
                }
            }
        }
    }

}
