// Stand-in for O365Comm (the SharePoint client library 001 calls): URL and value helpers.
using System;
using System.Linq;

namespace O365Comm.Utilities
{
    public static class General
    {
        // Path parts that lie inside a site rather than name one.
        private static readonly string[] sSitePageMarkers = { "/_layouts/", "/lists/", "/sitepages/", "/shared documents/", "/forms/", "/_vti_bin/" };

        /// <summary>
        /// The URI of the site (container) a URL points into, ending with '/': pages, lists and forms inside the
        /// site are cut off. Null for a blank URL or one that is not an absolute http(s) address.
        /// </summary>
        public static Uri BuildContainerUri(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
                return null;
            Uri uri;
            if (!Uri.TryCreate(url.Trim(), UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                return null;
            string path = uri.AbsolutePath;
            string lower = path.ToLowerInvariant();
            int cut = sSitePageMarkers.Select(m => lower.IndexOf(m, StringComparison.Ordinal)).Where(i => i >= 0).DefaultIfEmpty(-1).Min();
            if (cut >= 0)
                path = path.Substring(0, cut + 1);
            else if (path.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase))
                path = path.Substring(0, path.LastIndexOf('/') + 1);
            if (!path.EndsWith("/"))
                path += "/";
            return new Uri(uri.GetLeftPart(UriPartial.Authority) + path);
        }

        /// <summary>The site URL as the user typed it, trimmed and pointing at the site; unchanged when it is no URL.</summary>
        public static string NormalizeSiteUrl(string url)
        {
            string trimmed = url?.Trim() ?? string.Empty;
            return BuildContainerUri(trimmed)?.AbsoluteUri ?? trimmed;
        }

        /// <summary>Splits a SharePoint multi-value ("A;#B", ";#A;#B;#" or "A; B") into its values.</summary>
        public static string[] SplitChoices(string value)
        {
            if (string.IsNullOrEmpty(value))
                return new string[0];
            string[] parts = value.Contains(";#") ? value.Split(new[] { ";#" }, StringSplitOptions.None) : value.Split(';');
            return parts.Select(p => p.Trim()).Where(p => p.Length > 0).ToArray();
        }
    
        /// <summary>Two SharePoint ids (GUIDs with or without braces, or numbers) name the same object.</summary>
        internal static bool SameId(string a, string b)
        {
            return string.Equals(a?.Trim('{', '}'), b?.Trim('{', '}'), StringComparison.OrdinalIgnoreCase);
        }
    }
}
