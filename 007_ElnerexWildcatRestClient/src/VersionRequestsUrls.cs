using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Builds relative addresses for file versions under api/items/version.
    /// </summary>
    internal static class VersionRequestsUrls
    {
        #region Private Members

        // The base file version path for the rest calls
        private const string _basePath = "api/items/version";
        #endregion // Private Members

        #region Public Methods

        // Gets the base path for all file version url's.  All other urls append to the end of this url.
        public static string BasePath
        {
            get { return _basePath; }
        }

        // Gets the Url for the file version corresponding to the provided id.  Be sure to append
        // "?showDeleted=true" to return a deleted file version's properties.
        public static string GetFileVersionUrl(string id)
        {
            // Example: id "5" gives "api/items/version/5".
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, id);
        }

        // Gets the Url to promote a file version corresponding to the provided versionId.  
        // This will be located at api/items/version/promote/{fileId}/{versionId}
        public static string GetPromoteFileVersionUrl(string fileId, string versionId)
        {
            // Example: file "7" and version "3" give "api/items/version/promote/7/3"; the order is
            // file then version.
            return string.Format(CultureInfo.InvariantCulture, "{0}/promote/{1}/{2}", _basePath, fileId, versionId); 
        }

        #endregion // Public Methods
    }
}
