using Elnerex.IO.Utilities;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    /// <summary>
    /// The signed-in session with the desktop server: its API under "{BaseUrl}api/v1", the user
    /// ("me"), the storage calls of the cloud place and the renewal of the id token with the
    /// refresh token ("newToken"). Every request carries "Authorization: ID-Token {IdToken}"; a 401
    /// renews the id token once and sends the request again.
    /// </summary>
    public class DesktopServerClient : IDesktopServerClient, IDesktopServerClientInternal, IDisposable
    {
        private const string c_apiPath = "api/v1";
        private const string c_headerIdToken = "ID-Token";
        private const string c_mediaTypeJson = "application/json";
        private const string c_fieldIdToken = "id_token";
        private const string c_fieldRefreshToken = "refresh_token";

        private string m_idToken;

        public DesktopServerClient(string baseUrl, string idToken, string refreshToken)
        {
            BaseUrl = baseUrl.EndsWith("/") ? baseUrl : baseUrl + "/";
            BaseCanvasUrl = BaseUrl;
            Url = UriPath.Combine(BaseUrl, c_apiPath);
            m_idToken = idToken;
            RefreshToken = refreshToken;
            CommonClient = HttpClientFactory.Create(null);
            // Files go to the presigned addresses the storage calls return, so this client sends no
            // headers of its own; large maps may take long.
            FileClient = HttpClientFactory.Create(client => client.Timeout = TimeSpan.FromMinutes(30));
        }

        public event EventHandler SessionTokenChanged;

        public string BaseCanvasUrl { get; }
        public string BaseUrl { get; }
        public string Url { get; }
        public HttpClient CommonClient { get; }
        public HttpClient FileClient { get; }
        public string RefreshToken { get; set; }

        public string IdToken
        {
            get => m_idToken;
            set
            {
                if (m_idToken != value)
                {
                    m_idToken = value;
                    SessionTokenChanged?.Invoke(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// The signed-in user: {"id", "username", "email"}.
        /// </summary>
        public async Task<JObject> FetchUserInfoAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            var uri = new UriBuilder(Url).AddPath("me").Uri;
            using (var response = await DoRequest(() => CommonClient.GetAsync(uri, r => SetRequestHeaders(r), cancellationToken), cancellationToken))
            {
                return await response.Content.ReadAsJObjectAsync();
            }
        }

        public void SetRequestHeaders(HttpRequestMessage requestMessage, bool withJsonHeader = true, bool withIdToken = true)
        {
            if (withJsonHeader)
            {
                requestMessage.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(c_mediaTypeJson));
            }
            if (withIdToken && !string.IsNullOrEmpty(IdToken))
            {
                requestMessage.Headers.Authorization = new AuthenticationHeaderValue(c_headerIdToken, IdToken);
            }
        }

        public async Task<HttpResponseMessage> DoRequest(Func<Task<HttpResponseMessage>> requestFunction, CancellationToken cancellationToken = default(CancellationToken), bool ensureOk = true)
        {
            var response = await requestFunction();
            if (response.StatusCode == HttpStatusCode.Unauthorized && !string.IsNullOrEmpty(RefreshToken))
            {
                response.Dispose();
                await RefreshAccessTokenAsync(cancellationToken);
                response = await requestFunction();
            }
            if (ensureOk)
            {
                response.EnsureSuccessStatusCode(true);
            }
            return response;
        }

        /// <summary>
        /// Posts the refresh token to "newToken" and keeps the id token of the answer; a refused
        /// refresh token throws.
        /// </summary>
        public async Task RefreshAccessTokenAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            var body = new JObject { [c_fieldRefreshToken] = RefreshToken };
            var uri = new UriBuilder(Url).AddPath("newToken").Uri;
            using (var content = new StringContent(body.ToString(), Encoding.UTF8, c_mediaTypeJson))
            using (var response = await CommonClient.PostAsync(uri, content, r => SetRequestHeaders(r, true, false), cancellationToken))
            {
                response.EnsureSuccessStatusCode(true);
                IdToken = (string)(await response.Content.ReadAsJObjectAsync())[c_fieldIdToken];
            }
        }

        public void Dispose()
        {
            CommonClient.Dispose();
            FileClient.Dispose();
        }
    }
}
