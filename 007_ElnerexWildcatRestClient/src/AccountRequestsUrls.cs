/*
 * Builds relative account endpoint paths under api/accounts, formatting with the invariant
 * culture; the map-limit path passes its query part to UrlQueryBuilder.
 */
using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    internal static class AccountRequestsUrls
    {
        #region Private Members

        private const string _basePath = "api/accounts";

        #endregion // Private Members

        #region Public Properties

        public static string GetAccountUrl(string accountId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, accountId);
        }

        public static string GetMapLimitReachedUrl(string accountId, string rootFolderId)
        {
            var computedPath = string.Format(CultureInfo.InvariantCulture, "{0}/{1}/mapCountExceeded", _basePath, accountId);
            var queryBuilder = new UrlQueryBuilder(computedPath);
            // For account "A1" and folder "F9" the path is api/accounts/A1/mapCountExceeded, with
            // rootFolderId=F9 appended by UrlQueryBuilder and read back through its Url property.
            queryBuilder.AppendQueryItem("rootFolderId={0}", rootFolderId);
            return queryBuilder.Url;
        }

        #endregion // Public Properties
    }
}
