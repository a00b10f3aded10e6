using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace Elnerex.IO.Utilities
{
    /// <summary>
    /// Path and query helpers for REST addresses.
    /// </summary>
    public static class UriPath
    {
        /// <summary>
        /// How a key with several values, or a key the address already has, is written.
        /// Repeat: "k=a&amp;k=b" after the existing query; CommaSeparated: "k=a,b";
        /// Overwrite: one value per key (the last), replacing the key in the existing query.
        /// </summary>
        public enum MultipleValuesStyle
        {
            Repeat,
            CommaSeparated,
            Overwrite,
        }

        /// <summary>
        /// Joins segments with single slashes; a "/" segment only ends the path with a slash.
        /// For example, Combine("a/", "b", "/") gives "a/b/".
        /// </summary>
        public static string Combine(string path, params string[] segments)
        {
            return Combine(path, (IEnumerable<string>)segments);
        }

        public static string Combine(string path, IEnumerable<string> segments)
        {
            var result = path ?? string.Empty;
            foreach (var segment in segments ?? Enumerable.Empty<string>())
            {
                if (string.IsNullOrEmpty(segment))
                {
                    continue;
                }
                if (segment.Trim('/').Length == 0)
                {
                    result = result.EndsWith("/") ? result : result + "/";
                }
                else
                {
                    result = result.Length == 0 ? segment : result.TrimEnd('/') + "/" + segment.TrimStart('/');
                }
            }
            return result;
        }

        public static Uri Combine(Uri uri, params string[] segments)
        {
            return new Uri(Combine(uri.AbsoluteUri, segments));
        }

        public static Uri Combine(Uri uri, IEnumerable<string> segments)
        {
            return new Uri(Combine(uri.AbsoluteUri, segments));
        }

        /// <summary>
        /// The scheme, host and port of an address, e.g. "https://host:8080/".
        /// </summary>
        public static Uri GetDomainUri(Uri uri)
        {
            return new Uri(uri.GetLeftPart(UriPartial.Authority) + "/");
        }

        public static bool IsValidHttps(string address)
        {
            return Uri.TryCreate(address, UriKind.Absolute, out var uri) && uri.Scheme == Uri.UriSchemeHttps;
        }

        public static bool IsValidHttpOrHttps(this string address)
        {
            return Uri.TryCreate(address, UriKind.Absolute, out var uri) && (uri.Scheme == Uri.UriSchemeHttps || uri.Scheme == Uri.UriSchemeHttp);
        }

        /// <summary>
        /// True when both addresses have the same scheme, host and port and the path of uri starts,
        /// segment by segment, with the path of baseUri.
        /// </summary>
        public static bool IsPathStartWith(Uri uri, Uri baseUri)
        {
            if (Uri.Compare(uri, baseUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) != 0)
            {
                return false;
            }
            var path = uri.AbsolutePath.TrimEnd('/') + "/";
            var basePath = baseUri.AbsolutePath.TrimEnd('/') + "/";
            return path.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Appends the parameters, escaped, to a relative or absolute path, e.g.
        /// AddQueryToPath("user/search", {query=a b}) gives "user/search?query=a%20b".
        /// </summary>
        public static string AddQueryToPath(string path, NameValueCollection parameters, MultipleValuesStyle style = MultipleValuesStyle.Repeat)
        {
            var pathPart = path ?? string.Empty;
            var query = string.Empty;
            var index = pathPart.IndexOf('?');
            if (index >= 0)
            {
                query = pathPart.Substring(index + 1);
                pathPart = pathPart.Substring(0, index);
            }
            query = BuildQuery(query, parameters, style);
            return query.Length == 0 ? pathPart : pathPart + "?" + query;
        }

        internal static string BuildQuery(string existingQuery, NameValueCollection parameters, MultipleValuesStyle style)
        {
            var items = (existingQuery ?? string.Empty).TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            if (parameters == null)
            {
                return string.Join("&", items);
            }
            foreach (var key in parameters.AllKeys)
            {
                var values = parameters.GetValues(key) ?? new string[] { null };
                var escapedKey = Uri.EscapeDataString(key ?? string.Empty);
                switch (style)
                {
                    case MultipleValuesStyle.CommaSeparated:
                        items.Add(escapedKey + "=" + string.Join(",", values.Select(Escape)));
                        break;
                    case MultipleValuesStyle.Overwrite:
                        items.RemoveAll(i => string.Equals(Uri.UnescapeDataString(i.Split('=')[0]), key, StringComparison.OrdinalIgnoreCase));
                        items.Add(escapedKey + "=" + Escape(values.Last()));
                        break;
                    default:
                        items.AddRange(values.Select(v => escapedKey + "=" + Escape(v)));
                        break;
                }
            }
            return string.Join("&", items);
        }

        private static string Escape(string value)
        {
            return Uri.EscapeDataString(value ?? string.Empty);
        }
    }

    /// <summary>
    /// Fluent path and query building on System.UriBuilder.
    /// </summary>
    public static class UriBuilderExtensions
    {
        /// <summary>
        /// Appends a path segment with one slash between, e.g. "/api" + "storage" gives
        /// "/api/storage"; "/" only ends the path with a slash.
        /// </summary>
        public static UriBuilder AddPath(this UriBuilder builder, string segment)
        {
            builder.Path = UriPath.Combine(builder.Path, segment);
            return builder;
        }

        public static UriBuilder AddQuery(this UriBuilder builder, NameValueCollection parameters, UriPath.MultipleValuesStyle style = UriPath.MultipleValuesStyle.Repeat)
        {
            builder.Query = UriPath.BuildQuery(builder.Query, parameters, style);
            return builder;
        }
    }
}
