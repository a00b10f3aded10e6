using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Builds relative addresses for file and folder records under api/items; callers add the host.
    /// </summary>
    internal static class RecordRequestsUrls
    {
        #region Private Members

        // The base Records path for the rest calls
        private const string _basePath = "api/items"; 

        // formatted queries
        private const string _nameQueryFormat = "name={0}";
        private const string _parentIdQueryFormat = "parentId={0}";
        private const string _accountRefIdQueryFormat = "accountRefId={0}";
        private const string _searchQueryFormat = "query={0}";
        private const string _typeQueryFormat = "type={0}";
        private const string _showDeletedQueryFormat = "showDeleted={0}";

        #endregion // Private Members

        #region Public Methods

        // Gets the base path for all record url's.  All other urls append to the end of this url.
        public static string BasePath
        {
            get { return _basePath; }
        }

        // Gets the Url for the record corresponding to the provided itemId.  Be sure to append
        // "?showDeleted=true" to return a deleted item's properties.
        public static string GetItemUrl(string itemId)
        {
            // Invariant culture keeps formatting independent of the machine locale, e.g. item "42"
            // gives "api/items/42".
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, itemId);
        }
        
        // Gets the Url for a specific folder
        public static string GetFolderUrl(string folderId, bool countDeletedItems)
        {
            // Starts from the plain item address; with countDeletedItems the result gains a
            // showDeleted=true query.
            var queryBuilder = new UrlQueryBuilder(GetItemUrl(folderId));
            
            if(countDeletedItems)
                queryBuilder.AppendQueryItem(_showDeletedQueryFormat, "true");

            return queryBuilder.Url;
        }

        // Gets the Url for the content corresponding to the provided itemId.
        // Be sure to append "?showDeleted=true" to return deleted item's content.
        public static string GetContentUrl(string itemId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}/contents", _basePath, itemId);
        }

        // Gets the Url for the delete api call.
        public static string GetDeleteUrl()
        {
            // Fixed action path "api/items/delete"; the affected items are not part of the
            // address.
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, "delete");
        }

        // Gets the Url for the undelete api call.
        public static string GetUndeleteUrl()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, "undelete");
        }

        // Gets the Url for the destroy api call.
        public static string GetDestroyUrl()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, "destroy");
        }

        // Gets the Url for the checkout resource corresponding to the provided itemId.
        public static string GetCheckoutUrl(string itemId)
        {
            // Example: item "42" gives "api/items/42/wc".
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}/wc", _basePath, itemId);
        }

        // gets the subfolders url.
        public static string GetSubfoldersUrl(string folderId, bool showDeleted)
        {
            // Children are listed by querying the base path with parentId and type, not by nesting
            // under the folder address.
            UrlQueryBuilder queryBuilder = new UrlQueryBuilder(_basePath);
            // The third argument true is passed for parentId here, whereas SearchFilesUrl passes
            // false; its effect lives in UrlQueryBuilder.
            queryBuilder.AppendQueryItem(_parentIdQueryFormat, folderId, true);
            queryBuilder.AppendQueryItem(_typeQueryFormat, "folder");

            // Only adds showDeleted when true; false leaves the parameter out entirely.
            if (showDeleted)
                queryBuilder.AppendQueryItem(_showDeletedQueryFormat, "true");

            return queryBuilder.Url;
        }

        // gets the files url.
        public static string GetFilesUrl(string folderId, bool showDeleted)
        {
            UrlQueryBuilder queryBuilder = new UrlQueryBuilder(_basePath);
            queryBuilder.AppendQueryItem(_parentIdQueryFormat, folderId, true);
            queryBuilder.AppendQueryItem(_typeQueryFormat, "file");

            if (showDeleted)
                queryBuilder.AppendQueryItem(_showDeletedQueryFormat, "true");

            return queryBuilder.Url;
        }

        // gets the search records url.
        public static string SearchFilesUrl(string accountRefId, string query)
        {
            // Search is scoped by account and query text against the same base path used for
            // listing.
            UrlQueryBuilder queryBuilder = new UrlQueryBuilder(_basePath);
            queryBuilder.AppendQueryItem(_accountRefIdQueryFormat, accountRefId, false);
            queryBuilder.AppendQueryItem(_searchQueryFormat, query, false);

            return queryBuilder.Url;
        }

        #endregion // Public Methods
    }
}
