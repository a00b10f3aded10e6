/*
 * Produces the api/acl/{itemId} path for an item's access list; string.Format writes a null id as
 * empty, giving api/acl/.
 */
using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
	internal static class AclRequestsUrls
	{
		#region Private Members

		private const string _basePath = "api/acl";
		#endregion // Private Members

		#region Public Properties

		public static string GetItemAclUrl(string itemId)
		{
            return string.Format(CultureInfo.InvariantCulture, "{0}/{1}", _basePath, itemId);
		}

		#endregion // Public Properties
	}
}
