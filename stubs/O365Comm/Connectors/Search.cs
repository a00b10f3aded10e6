// Stand-in for O365Comm (the SharePoint client library 001 calls): site search over the items of the
// site's lists (and of its sub-sites, unless the query keeps to the site), from the stand-in's site folders.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace O365Comm.Connectors
{
    public class QueryResultItem
    {
        internal QueryResultItem(string displayName, string url, string fileExtension)
        {
            DisplayName = displayName ?? string.Empty;
            Url = url ?? string.Empty;
            FileExtension = fileExtension ?? string.Empty;
        }

        public string DisplayName { get; }
        public string Url { get; }
        public string FileExtension { get; }
    }

    /// <summary>Event-style search: each call starts the work and raises its Completed event when done.</summary>
    public class Search : BaseConnector
    {
        public delegate void SearchCompletedEventHandler(object sender);

        public Search(IActivityReporter activityReporter, LoginTypes loginType, Uri siteUri) : base(activityReporter, siteUri)
        {
            LoginType = loginType;
        }

        public LoginTypes LoginType { get; }
        public List<QueryResultItem> QueryResultItems { get; private set; }
        /// <summary>The fields a query can name (internal names of every list's columns), after GetSearchMetaData.</summary>
        public List<string> SearchableProperties { get; private set; } = new List<string>();

        public event SearchCompletedEventHandler GetSearchMetaDataCompleted;
        public event SearchCompletedEventHandler QueryCompleted;

        public bool GetSearchMetaData()
        {
            return start(() => SearchableProperties = lists().SelectMany(l => SiteStore.ReadList(l.Item2).Columns.Select(c => c.Name))
                .Distinct().ToList(), () => GetSearchMetaDataCompleted?.Invoke(this));
        }

        public bool Query(Query query)
        {
            if (query == null)
                return false;
            return start(() =>
            {
                var results = new List<QueryResultItem>();
                foreach (Tuple<Uri, string> list in lists(query.SearchSiteOnly))
                {
                    ListData data = SiteStore.ReadList(list.Item2);
                    var site = new Site(ActivityReporter, list.Item1, true);
                    var spList = new List(site, list.Item2, data);
                    foreach (var values in data.Items.Where(v => query.Matches(spList, v)))
                    {
                        var item = new Item(spList, values);
                        Uri url = item.FileUri ?? item.DisplayUri;
                        results.Add(new QueryResultItem(item.DisplayName, url?.AbsoluteUri, item.FileExtension));
                    }
                }
                QueryResultItems = results;
            }, () => QueryCompleted?.Invoke(this));
        }

        // The list files of the site and, unless siteOnly, of every site below it.
        private IEnumerable<Tuple<Uri, string>> lists(bool siteOnly = false)
        {
            var sites = new List<Uri> { Uri };
            for (int i = 0; i < sites.Count && !siteOnly; i++)
                sites.AddRange(SiteStore.SubSites(sites[i]));
            return sites.SelectMany(s => SiteStore.ListFiles(s).Select(f => Tuple.Create(s, f))).ToList();
        }

        private bool start(Action work, Action completed)
        {
            if (REST.AuthorizationsManager.GetAuthorization(Uri) == null)
            {
                Done(new REST.SPException("401 Unauthorized: sign in to " + Uri.AbsoluteUri + " first.", 401));
                return false;
            }
            // The Completed event comes back on the caller's synchronization context (its UI thread), if it has one.
            System.Threading.SynchronizationContext caller = System.Threading.SynchronizationContext.Current;
            Task.Run(() =>
            {
                Report("Searching " + Uri.AbsoluteUri);
                try
                {
                    if (!SiteStore.Exists(Uri))
                        throw new REST.SPException("404 Not Found: there is no site at " + Uri.AbsoluteUri + ".", 404);
                    work();
                    Done(null);
                }
                catch (Exception ex) when (ex is REST.SPException || ex is System.IO.IOException)
                {
                    Done(ex);
                }
                if (caller != null)
                    caller.Post(_ => completed(), null);
                else
                    completed();
            });
            return true;
        }
    }
}
