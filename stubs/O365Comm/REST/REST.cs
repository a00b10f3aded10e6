// Stand-in for O365Comm (the SharePoint client library 001 calls): its REST layer's error type, the kept
// sign-ins, and file download, over the stand-in's site folders (see Settings).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace O365Comm.REST
{
    /// <summary>A call that SharePoint refused; SPCode is the HTTP status (401, 404, 400, ...).</summary>
    public class SPException : Exception
    {
        public SPException(string message, int spCode) : base(message)
        {
            SPCode = spCode;
        }

        public int SPCode { get; }

        /// <summary>SharePoint could not run the query it was given (a bad filter or field name).</summary>
        public bool IsInvalidClientQueryException
        {
            get { return SPCode == 400; }
        }
    }

    /// <summary>A kept sign-in to a site (and the sites below it).</summary>
    public class Authorization
    {
        internal Authorization(Uri siteUri)
        {
            SiteUri = siteUri;
            SignedInOn = DateTime.Now;
        }

        public Uri SiteUri { get; }
        public DateTime SignedInOn { get; }
    }

    /// <summary>The sign-ins the user made in this process, by site URI.</summary>
    public static class AuthorizationsManager
    {
        private static readonly Dictionary<string, Authorization> sAuthorizations =
            new Dictionary<string, Authorization>(StringComparer.OrdinalIgnoreCase);

        internal static void SetAuthorization(Uri siteUri)
        {
            lock (sAuthorizations)
                sAuthorizations[key(siteUri)] = new Authorization(siteUri);
        }

        /// <summary>The sign-in that covers the URI (its own or the nearest site's above it), or null.</summary>
        public static Authorization GetAuthorization(Uri uri)
        {
            string wanted = key(uri);
            lock (sAuthorizations)
                return sAuthorizations.Where(a => wanted.StartsWith(a.Key, StringComparison.OrdinalIgnoreCase))
                    .OrderByDescending(a => a.Key.Length).Select(a => a.Value).FirstOrDefault();
        }

        /// <summary>Forgets the sign-in to the site; with includeSubSites, those below it too.</summary>
        public static void RemoveAuthorization(Uri siteUri, bool includeSubSites)
        {
            string removed = key(siteUri);
            lock (sAuthorizations)
                foreach (string k in sAuthorizations.Keys.ToList())
                    if (k.Equals(removed, StringComparison.OrdinalIgnoreCase)
                        || (includeSubSites && k.StartsWith(removed, StringComparison.OrdinalIgnoreCase)))
                        sAuthorizations.Remove(k);
        }

        private static string key(Uri uri)
        {
            string s = uri.GetLeftPart(UriPartial.Path);
            return s.EndsWith("/") ? s : s + "/";
        }
    }

    public static class IO
    {
        /// <summary>Opens a file of a document library, found under the site folder by its URL path.</summary>
        public static Stream Download(Authorization authorization, Uri fileUri, string accept)
        {
            if (authorization == null)
                throw new SPException("401 Unauthorized: sign in to " + fileUri.GetLeftPart(UriPartial.Authority) + " first.", 401);
            string path = Connectors.SiteStore.SiteFolder(fileUri);
            if (!File.Exists(path))
                throw new SPException("404 Not Found: " + fileUri.AbsoluteUri, 404);
            return File.OpenRead(path);
        }
    }
}
