/*
 * Contract for the desktop server client: base URLs, the current ID token, two HttpClient
 * instances, a user info fetch, header setup, a request wrapper and access token refresh, plus an
 * event for session token changes. A separate internal interface lets this assembly set the
 * refresh and ID tokens.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    public interface IDesktopServerClient
    {
        string BaseCanvasUrl { get; }
        string BaseUrl { get; }
        string Url { get; }
        string IdToken { get; }
        HttpClient CommonClient { get; }
        HttpClient FileClient { get; }
        event EventHandler SessionTokenChanged;

        Task<JObject> FetchUserInfoAsync(CancellationToken cancellationToken = default(CancellationToken));
        /// <summary>
        /// Both switches default to true, so a caller must opt out of the JSON header or the ID
        /// token explicitly.
        /// </summary>
        void SetRequestHeaders(HttpRequestMessage requestMessage, bool withJsonHeader = true, bool withIdToken = true);
        /// <summary>
        /// Takes a delegate that produces the response task, not a ready response. ensureOk
        /// defaults to true.
        /// </summary>
        Task<HttpResponseMessage> DoRequest(
            Func<Task<HttpResponseMessage>> requestFunction,
            CancellationToken cancellationToken = default(CancellationToken),
            bool ensureOk = true);

        Task RefreshAccessTokenAsync(CancellationToken cancellationToken = default(CancellationToken));
    }

    /// <summary>
    /// Internal, so only this assembly can read or replace the tokens.
    /// </summary>
    internal interface IDesktopServerClientInternal
    {
        string RefreshToken { get; set; }
        string IdToken { get; set; }
    }
}
