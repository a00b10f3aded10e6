// Stand-in for O365Comm (the SharePoint client library 001 calls): a SharePoint site, read from its folder
// (see Settings). Sign-in is a plain stand-in: a site that exists lets the user in unless it refuses everyone.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace O365Comm.Connectors
{
    public class Site : BaseConnector
    {
        public Site(IActivityReporter activityReporter, Uri uri, bool tryWindowsCredentialsFirst)
            : base(activityReporter, Utilities.General.BuildContainerUri(uri.AbsoluteUri) ?? uri)
        {
            TryWindowsCredentialsFirst = tryWindowsCredentialsFirst;
            LoginType = tryWindowsCredentialsFirst ? LoginTypes.WindowsAuthentication : LoginTypes.Claims;
            DisplayName = Uri.AbsoluteUri;
        }

        private Site(Site parent, Uri uri) : this(parent.ActivityReporter, uri, parent.TryWindowsCredentialsFirst)
        {
            Container = parent;
            UseUtcTime = parent.UseUtcTime;
        }

        public bool TryWindowsCredentialsFirst { get; }
        public LoginTypes LoginType { get; }
        public bool UseUtcTime { get; set; }
        public bool DisplayErrorMessages { get; set; } = true;
        /// <summary>True while the user's sign-in to this site (or a site above it) is kept.</summary>
        public bool IsAuthorized
        {
            get { return REST.AuthorizationsManager.GetAuthorization(Uri) != null; }
        }
        public string Description { get; private set; } = string.Empty;
        public DateTime LastGotMembers { get; private set; } = DateTime.MinValue;
        public List<Member> Members { get; private set; } = new List<Member>();
        public List<Group> Groups { get; private set; } = new List<Group>();
        public List<List> Lists { get; private set; } = new List<List>();
        public List<Site> SubSites { get; private set; } = new List<Site>();

        /// <summary>
        /// Signs in: true when the site exists and lets the user in (the stand-in asks nothing). A site that is not
        /// there or refuses the user throws its SPException, which the caller reports.
        /// </summary>
        public async Task<bool> TestConnectionAsync(CancellationToken cancellationToken, IWin32Window parentWindow)
        {
            bool connected = await run(cancellationToken, "Testing connection", site =>
            {
                if (site.Refuse)
                    throw new REST.SPException("401 Unauthorized: access to " + Uri.AbsoluteUri + " is denied.", 401);
                REST.AuthorizationsManager.SetAuthorization(Uri);
            });
            if (!connected && LastException != null)
                throw LastException;
            return connected;
        }

        public Task<bool> GetInformationAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading site information", site =>
            {
                ID = site.Id;
                DisplayName = string.IsNullOrEmpty(site.Title) ? Uri.AbsoluteUri : site.Title;
                Description = site.Description ?? string.Empty;
            });
        }

        /// <summary>The members of the site collection: those of this site and of the sites above it.</summary>
        public Task<bool> GetMembersFromSiteCollectionAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading members", site =>
            {
                var members = new List<Member>();
                for (Site s = this; s != null; s = s.Container as Site)
                {
                    SiteData data = s == this ? site : SiteStore.ReadSite(s.Uri);
                    foreach (MemberData m in data?.Members ?? new List<MemberData>())
                        if (!members.Any(x => x.ID == m.Id))
                            members.Add(new Member(m.Id, m.Name, m.Email, m.Login));
                }
                Members = members;
                LastGotMembers = DateTime.Now;
            });
        }

        public Task<bool> GetGroupsAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading groups",
                site => Groups = site.Groups.Select(g => new Group(g.Id, g.Name)).ToList());
        }

        public Task<bool> GetListsAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading lists", site =>
                Lists = SiteStore.ListFiles(Uri).Select(f => new List(this, f, SiteStore.ReadList(f))).ToList());
        }

        public Task<bool> GetSubSitesAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading sub-sites", site =>
            {
                var subSites = new List<Site>();
                foreach (Uri uri in SiteStore.SubSites(Uri))
                {
                    var subSite = new Site(this, uri);
                    SiteData data = SiteStore.ReadSite(uri);
                    subSite.ID = data.Id;
                    subSite.DisplayName = string.IsNullOrEmpty(data.Title) ? uri.AbsoluteUri : data.Title;
                    subSite.Description = data.Description ?? string.Empty;
                    subSites.Add(subSite);
                }
                SubSites = subSites;
            });
        }

        /// <summary>Runs one call against the site's folder and records its outcome; a missing site is a 404.</summary>
        private Task<bool> run(CancellationToken cancellationToken, string activity, Action<SiteData> call)
        {
            return Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                Report(activity + ": " + Uri.AbsoluteUri);
                try
                {
                    SiteData site = SiteStore.ReadSite(Uri);
                    if (site == null)
                        throw new REST.SPException("404 Not Found: there is no site at " + Uri.AbsoluteUri + ".", 404);
                    if (!IsAuthorized && activity != "Testing connection")
                        throw new REST.SPException("401 Unauthorized: sign in to " + Uri.AbsoluteUri + " first.", 401);
                    call(site);
                    return Done(null);
                }
                catch (Exception ex) when (ex is REST.SPException || ex is IOException || ex is Newtonsoft.Json.JsonException)
                {
                    return Done(ex);
                }
            }, cancellationToken);
        }
    }
}
