/*
 * Compares site connections by URL alone, through Utils.AreSiteUrlsEqual, via one shared instance;
 * SPSiteConnection's Equals and GetHashCode both use it.
 */
using System.Collections.Generic;
using O365Comm.Connectors;

namespace MMSharePointConnector.SiteConnections
{
	internal class SPSiteConnectionByUrlEqualityComparer : IEqualityComparer<SPSiteConnection>
	{
		private SPSiteConnectionByUrlEqualityComparer() { }
		public static SPSiteConnectionByUrlEqualityComparer Instance { get; } = new SPSiteConnectionByUrlEqualityComparer();

		public bool Equals(SPSiteConnection x, SPSiteConnection y)
		{
			return  ReferenceEquals(x, y) 
				|| (   (x != null)
					&& (y != null)
					&& (Utils.AreSiteUrlsEqual(x.SiteUrl, y.SiteUrl)));
		}

		public int GetHashCode(SPSiteConnection obj)
		{
			// A null connection or a null URI hashes to 0.
			return obj?.GetSiteUri()?.GetHashCode() ?? default(int);
		}
	}
}
