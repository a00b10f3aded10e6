using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// A connection to one remote data site, as the remote data host drives it. The host creates
    /// the client from IRemoteDataSourceType.ClientType with its stored Settings (or the site
    /// information of a new connection), sets Host, and stores the queries the client returns.
    /// Topics travel as JSON (keys in RemoteDataConstants).
    /// </summary>
    public interface IRemoteDataClient : IDisposable
    {
        IRemoteDataClientHost Host { get; set; }

        RemoteDataSiteInformation SiteInformation { get; }

        string Name { get; }

        string AccountName { get; }

        bool IsLoggedIn { get; }

        /// <summary>
        /// The settings the host stores and hands back to the constructor.
        /// </summary>
        JObject Settings { get; }

        Stream ImageStream { get; }

        event EventHandler SessionChanged;

        event EventHandler UiLoggedOut;

        bool ShowLoginUi();

        void Logout();

        /// <summary>
        /// Returns the new query, or null when cancelled.
        /// </summary>
        JObject AddQuery();

        JObject EditQuery(JObject queryObject);

        /// <summary>
        /// Returns the query's topic tree.
        /// </summary>
        Task<JToken> RefreshQueryAsync(JObject queryObject, CancellationToken cancellationToken);

        Task<JToken> RefreshItemAsync(string itemId, JObject queryObject, CancellationToken cancellationToken);

        /// <summary>
        /// Sends the edited fields of a topic back to the remote item.
        /// </summary>
        Task<JToken> EditItemAsync(JObject itemObject, JObject queryObject, CancellationToken cancellationToken);

        Task<JToken> DownloadIconAsync(string iconUrl, string tempPath, CancellationToken cancellationToken);

        Task<JToken> GetUsersAsync(JObject queryObject, CancellationToken cancellationToken);
    }
}
