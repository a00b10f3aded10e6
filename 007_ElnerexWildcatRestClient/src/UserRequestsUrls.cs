/*
 * Builds user endpoint paths: a fixed api/authenticate path, api/users/{userId} for one user, and
 * an api/users query filtered by account and, optionally, by role.
 */
using System;
using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    internal static class UserRequestsUrls
    {
        #region Private Members

        private const string _basePath = "api/users";

        #endregion //Private Members

        #region Public Properties

        public static string AuthenticateUrl
        {
            get { return "api/authenticate"; }
        }

        public static string GetUserUrl(string userId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, userId);
        }

        public static string GetAccountUsersUrl(string accountRefId, string accountRole)
        {
            UrlQueryBuilder queryBuilder = new UrlQueryBuilder(_basePath);
            queryBuilder.AppendQueryItem("accountRefId={0}", accountRefId);

            // A null or empty role adds no filter, so ("A1", null) yields api/users with only
            // accountRefId=A1, while ("A1", "READER") also appends accountRole=READER.
            if (!String.IsNullOrEmpty(accountRole))
                queryBuilder.AppendQueryItem("accountRole={0}", accountRole);

            return queryBuilder.Url;
        }

        #endregion
    }
}
