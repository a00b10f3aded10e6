using System;
using System.Collections.Generic;
using O365Comm.Connectors;
using System.Linq;
using System.Text;
using Elnerex;

namespace MMSharePointConnector.SharePointItems
{
	/// <summary>
	/// Cache of sites keyed by URI, compared without regard to case.
	/// </summary>
	public class SharePointCache
	{
		private List<Site> _siteCache;

		public SharePointCache()
		{
			_siteCache = [];
		}

		public void AddSite(Site aSite)
		{
			AddSite(aSite, false);
		}

		/// <summary>
		/// An existing site with the same URI is kept unless replace is set, in which case it is
		/// swapped for the new one.
		/// </summary>
		public void AddSite(Site aSite, bool replace)
		{
			bool shouldAdd = false;
			Site site = getSite(_siteCache, aSite.Uri.ToString());
			if (site != null)
			{
				if (replace)
				{
					_siteCache.Remove(site);
					shouldAdd = true;
				}
			}
			else
			{
				shouldAdd = true;
			}
			if (shouldAdd)
				_siteCache.Add(aSite);
		}

		public Site? GetSite(string siteURL)
		{
			return findSite(_siteCache, siteURL);
		}


		public O365Comm.Connectors.List? GetSPList(string siteURL, string listID)
		{
			O365Comm.Connectors.List? list = null;
			Site? site = GetSite(siteURL);
			if (site != null)
			{
				foreach (O365Comm.Connectors.List l in site.Lists)
				{
					if (SPUtils.AreIdsEqual(l.ID, listID))
					{
						list = l;
						break;
					}
				}

			}
			return list;
		}

		/// <summary>
		/// Example: for ".../sites/a/Lists/x/", each pass removes one trailing segment, trying
		/// ".../sites/a/Lists", then ".../sites/a", until a cached site matches. The search then
		/// continues through that site's subsites with the full URL. Any exception gives null.
		/// </summary>
		private Site? findSite(IEnumerable<Site> sites, string url)
		{
			Site? site = null;
			//
			// Try to locate the site in the sites list directly with the specified
			// URL.  If that fails, it is possible that the URL specified is to a folder
			// inside a folder.  If this is the case, we need to truncate the folder
			// until we locate the site that we are looking for.
			//
			try
			{
				site = getSite(sites, url);
				if (site == null)
				{
					StringBuilder sb = new StringBuilder(url);
					string[] urlSplit = url.Split("/".ToCharArray()[0]);
					Site? parentSite = null;
					if (urlSplit != null && urlSplit.Length > 0)
					{
						//
						// Since the URLs to SharePoint folders end in a "/" we have an empty
						// string at the end of the string, we skip this value.
						//
						for (int i = urlSplit.Length; i > 0 && parentSite == null; i--)
						{
							string folderName = urlSplit[i - 1];
							if (folderName != string.Empty)
							{
								//
								// Each time through we remove the last folder from the URL.
								// When we reach the bottom, we should hit a site at one of 
								// these levels.
								//
								sb.Remove(sb.Length - (folderName.Length + 1), folderName.Length + 1);
								parentSite = getSite(sites, sb.ToString()) ?? getSite(sites, sb.ToString().TrimEnd('/'));
							}
						}
					}

					//
					// If we found a parent site, we search through the subsites to find the
					// URL that we are looking for.
					//
					if (parentSite != null)
					{
						site = findSite(parentSite.SubSites, url);
					}
				}
			}
			catch (Exception) { }

			return site;
		}

		private Site? getSite(IEnumerable<Site> sites, string url)
		{
			Site? site = null;

			if (!string.IsNullOrEmpty(url))
			{
				foreach (Site aSite in sites)
				{
					// ToUpper uses the current culture, so the match can depend on the machine's
					// locale.
					string siteURLUpper = aSite.Uri.ToString().ToUpper();
					string siteToFindUpper = url.ToString().ToUpper();
					if (siteURLUpper.Equals(siteToFindUpper))
					{
						site = aSite;
						break;
					}
				}
			}


			return site;
		}
	}
}
