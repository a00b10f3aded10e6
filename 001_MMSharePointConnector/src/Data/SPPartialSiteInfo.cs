/*
 * Holds the ID, display name and URL of one SharePoint site as mutable strings; the class is
 * serializable and only stores these values.
 */
using System;

namespace MMSharePointConnector.Data
{
    /// <summary>
    /// Partial info about a SharePoint site.
    /// </summary>
    [Serializable()]
    public class SPPartialSiteInfo
    {
        #region Private Members

        private string _siteName = "";
        private string _siteURL = "";
        private string _siteID = "";

        #endregion // Private Members

        /// <summary>
        /// Arguments come in ID, name, URL order, unlike the field order; each replaces its
        /// empty-string default exactly as given, null included.
        /// </summary>
        public SPPartialSiteInfo(string siteID, string siteName, string siteURL)
        {
            _siteName = siteName;
            _siteURL = siteURL;
            _siteID = siteID;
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
    }
}
