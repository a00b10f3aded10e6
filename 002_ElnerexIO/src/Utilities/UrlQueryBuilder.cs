/*
 * Builds a URL string step by step through chained calls, adding path segments and then query
 * items. For example, new UrlQueryBuilder("api").AppendPath("a", "b").AppendQueryItem("x",
 * "1").AppendQueryItem("y", "2") gives "api/a/b?x=1&y=2".
 */
namespace Elnerex.IO.Utilities
{
    public class UrlQueryBuilder
    {
        /// <summary>
        /// Counts the query items added so far; it decides whether the next separator is "?" or
        /// "&amp;".
        /// </summary>
        private int _queryItemsCount;

        public UrlQueryBuilder(string path)
        {
            Url = path;
        }

        public string Url { get; private set; }

        public UrlQueryBuilder AppendPath(string token)
        {
            // Each segment gets a leading "/" and is inserted as given, with no escaping.
            Url = $"{Url}/{token}";
            return this;
        }

        public UrlQueryBuilder AppendPath(params string[] list)
        {
            foreach (var item in list)
            {
                AppendPath(item);
            }
            return this;
        }

        public UrlQueryBuilder AppendQueryItem(string queryItemString)
        {
            var joinString = _queryItemsCount == 0 ? "?" : "&";
            Url = $"{Url}{joinString}{queryItemString}";
            _queryItemsCount++;
            return this;
        }

        public UrlQueryBuilder AppendQueryItem(string name, string value)
        {
            return AppendQueryItem($"{name}={value}");
        }

        /// <summary>
        /// With the flag set, an empty or null value is written as the literal text "null", giving
        /// "name=null".
        /// </summary>
        public UrlQueryBuilder AppendQueryItem(string name, string value, bool convertNullOrEmptyValue)
        {
            if (convertNullOrEmptyValue && string.IsNullOrEmpty(value))
            {
                value = "null";
            }
            return AppendQueryItem(name, value);
        }

        /// <summary>
        /// Lets a builder be used wherever a string is expected; a null builder throws
        /// NullReferenceException.
        /// </summary>
        public static implicit operator string(UrlQueryBuilder builder)
        {
            return builder.Url;
        }
    }
}
