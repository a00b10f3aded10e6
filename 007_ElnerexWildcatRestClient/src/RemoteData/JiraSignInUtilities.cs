using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web;
using Elnerex.IO.Utilities;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// The browser step of the OAuth sign-in that the Cloud and Data Center sign-in windows share:
    /// the authorization page to open, and the code read from the redirect it ends in.
    /// </summary>
    internal static class JiraSignInUtilities
    {
        /// <summary>
        /// The authorization page: authorizeUri with client id, redirect, scopes, state and the
        /// extra parameters (Cloud's audience and prompt).
        /// </summary>
        internal static Uri BuildAuthorizeUri(string authorizeUri, string clientId, IEnumerable<string> scopes, string state, NameValueCollection extraParameters = null)
        {
            var parameters = new NameValueCollection
            {
                { "client_id", clientId },
                { "redirect_uri", JiraDataClient.RedirectUri },
                { "response_type", "code" },
                { "scope", string.Join(" ", scopes ?? Array.Empty<string>()) },
                { "state", state },
            };
            if (extraParameters != null)
            {
                parameters.Add(extraParameters);
            }
            return new UriBuilder(authorizeUri).AddQuery(parameters).Uri;
        }

        /// <summary>
        /// True when the browser reached the redirect URI; then code holds the authorization code,
        /// or error the reason there is none (the site's error, or a state that is not ours).
        /// </summary>
        internal static bool TryReadRedirect(Uri uri, string state, out string code, out string error)
        {
            code = null;
            error = null;
            if (uri == null || !uri.AbsoluteUri.StartsWith(JiraDataClient.RedirectUri, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }
            var query = HttpUtility.ParseQueryString(uri.Query);
            if (!string.IsNullOrEmpty(query["error"]))
            {
                error = query["error_description"] ?? query["error"];
            }
            else if (query["state"] != state || string.IsNullOrEmpty(query["code"]))
            {
                error = Properties.Resources.ErrorJiraSignInInvalidData;
            }
            else
            {
                code = query["code"];
            }
            return true;
        }
    }
}
