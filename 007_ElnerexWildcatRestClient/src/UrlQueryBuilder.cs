/*
 * Builds a URL by appending query items, with ? before the first item and & before each later one.
 * For example, path /items plus a=1 and b=2 gives /items?a=1&b=2.
 */
namespace Elnerex.Wildcat.RestClient
{
	internal class UrlQueryBuilder
	{
		private string _url;
		private int _queryItemsCount;

		public UrlQueryBuilder(string path)
		{
			_url = path;
		}

		public string Url
		{
			get { return _url; }
		}

		public void AppendQueryItem(string queryItemString)
		{
			string delim = _queryItemsCount == 0 ? "?" : "&";
			_url += delim + queryItemString;
			_queryItemsCount++;
		}

		public void AppendQueryItem(string format, string value)
		{
			AppendQueryItem(string.Format(format, value));
		}

		public void AppendQueryItem(string format, string value, bool convertNullOrEmptyValue)
		{
			if (convertNullOrEmptyValue && string.IsNullOrEmpty(value)) {
				// The literal text null is sent in place of a null or empty value.
				value = "null";
			}
			AppendQueryItem(format, value);
		}
	}
}
