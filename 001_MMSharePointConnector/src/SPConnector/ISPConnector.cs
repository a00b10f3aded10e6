/*
 * Declares the asynchronous SharePoint operations: authenticating a site connection, reading site
 * info with optional sub-sites, and filling in one or several lists. Each one takes a
 * CancellationToken.
 */
using MMSharePointConnector.Data;
using MMSharePointConnector.SiteConnections;
using O365Comm.Connectors;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace MMSharePointConnector.SPConnector
{
    internal interface ISPConnector
    {
        Task<bool> AuthenticateAsync(SPSiteConnection siteConnection, bool assignName, IEnumerable<string> existingNames, IWin32Window parentWindow, CancellationToken cancellationToken);

        Task<bool> ReadSiteInfoAsync(SPSiteConnection siteConnection, bool readSubSites, CancellationToken cancellationToken);

        Task<bool> GetListInfoAsync(List spList, CancellationToken cancellationToken);

        /// <summary>
        /// List&lt;List&gt; is a generic list of the same List type that GetListInfoAsync takes.
        /// </summary>
        Task<List<List>> GetListsInfoAsync(IEnumerable<List> spLists, CancellationToken cancellationToken);
    }
}
