/*
 * Builds a relative URL string in place: path segments are joined with slashes, then query items
 * follow as name=value, with no escaping. Every append returns the same builder so calls chain,
 * and the implicit string conversion lets a builder stand where a URL string is expected.
 */
namespace Elnerex.Wildcat.RestClient.Framework
{
    internal class UrlQueryBuilder
    {
        private int _queryItemsCount;

        public UrlQueryBuilder(string path)
        {
            Url = path;
        }

        public string Url { get; private set; }

        public UrlQueryBuilder AppendPath(string token)
        {
            Url += "/" + token;
            return this;
        }

        public UrlQueryBuilder AppendPath(params string[] list)
        {
            foreach (var token in list)
            {
                AppendPath(token);
            }
            return this;
        }

        public UrlQueryBuilder AppendQueryItem(string queryItemString)
        {
            // The count alone picks the separator: "items" then a=1 then b=2 gives
            // "items?a=1&b=2".
            var separator = (_queryItemsCount == 0) ? "?" : "&";
            Url = Url + separator + queryItemString;
            _queryItemsCount++;
            return this;
        }

        public UrlQueryBuilder AppendQueryItem(string name, string value)
        {
            return AppendQueryItem(name + "=" + value);
        }

        public UrlQueryBuilder AppendQueryItem(string name, string value, bool convertNullOrEmptyValue)
        {
            if (convertNullOrEmptyValue && string.IsNullOrEmpty(value))
            {
                // With the flag set, a null or empty value is sent as the literal text null, so
                // "x" with "" gives "x=null".
                value = "null";
            }
            return AppendQueryItem(name, value);
        }

        public static implicit operator string(UrlQueryBuilder builder)
        {
            return builder.Url;
        }
    }
}
