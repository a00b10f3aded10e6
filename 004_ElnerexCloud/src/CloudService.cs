/*
 * Client for the cloud REST API. It owns one HttpClient whose base address is the service address
 * plus api/v1/, with a JSON Accept header. Every API call goes out through SendAsync, which
 * attaches the ID-Token header from IdToken and, on a 401, renews that token once with the refresh
 * token and resends. The id token is shared state: renewal and Logout both assign it, raising
 * IdTokenChanged, and CreateRequest reads it for each request. CaptureManager is created on first
 * use and reuses this same client, so disposing the service also stops the manager's calls from
 * working.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Elnerex.Cloud
{
    public class CloudService : IDisposable
    {
        private CaptureManager m_captureService;
        /// <summary>
        /// Its base address and Accept header are set in InitHttpClient. Dispose sets the field to
        /// null.
        /// </summary>
        private HttpClient m_httpClient = new HttpClient();

        private string m_idToken;
        /// <summary>
        /// The api segment is combined with Address by Uri rules, so Address needs a trailing slash
        /// to keep its last path segment. A base ending in /app/ gives /app/api/v1/, while one
        /// ending in /app gives /api/v1/.
        /// </summary>
        public CloudService(Uri address, string refreshToken, string idToken)
        {
            Address = address;
            RestApiAddress = new Uri(Address, $"{Constants.EndpointApi}/{Version}/");
            RefreshToken = refreshToken;
            m_idToken = idToken;

            // Must run after RestApiAddress is assigned, because it copies that value into
            // BaseAddress.
            InitHttpClient();
        }
        #region Properties

        /// <summary>
        /// Raised with null event args on every assignment to IdToken, including renewal and
        /// Logout, even when the value does not change.
        /// </summary>
        public event EventHandler IdTokenChanged;

        public const string Version = "v1";
        public Uri Address { get; private set; }
        public Uri RestApiAddress { get; private set; }

        public string IdToken
        {
            get
            {
                return m_idToken;
            }
            set
            {
                m_idToken = value;
                IdTokenChanged?.Invoke(this, null);
            }
        }
        /// <summary>
        /// Private; used only as the body of the renew and logout requests.
        /// </summary>
        string RefreshToken { get; set; }

        /// <summary>
        /// Created on first access and then reused, so every caller shares one manager.
        /// </summary>
        public CaptureManager CaptureManager
        {
            get
            {
                if (m_captureService == null)
                {
                    m_captureService = new CaptureManager(this);
                }
                return m_captureService;
            }
        }

        #endregion Properties

        #region Methods

        #region API

        /// <summary>
        /// A non-success status, or a body that is not JSON, ends in HttpRequestException.
        /// </summary>
        public async Task<CloudUser> Me(CancellationToken cancelationToken = default(CancellationToken))
        {
            using (HttpResponseMessage response = await SendAsync(Constants.EndPointMe, HttpMethod.Get, null, cancelationToken))
            {
                response.EnsureSuccessStatusCode();
                string responseContent = await response.Content.ReadAsStringAsync();
                try
                {
                    return JsonConvert.DeserializeObject<CloudUser>(responseContent);
                }
                catch (JsonReaderException)
                {
                    HttpResponseMessage ex = new HttpResponseMessage(HttpStatusCode.BadRequest);
                    throw new HttpRequestException(ex.ReasonPhrase);
                }
            }
        }
        /// <summary>
        /// Returns the final status code without throwing. A 401 that renewal could not cure comes
        /// back as Unauthorized.
        /// </summary>
        public async Task<HttpStatusCode> Status(CancellationToken cancelationToken = default(CancellationToken))
        {
            using (HttpResponseMessage response = await SendAsync(Constants.EndPointStatus, HttpMethod.Get, null, cancelationToken))
            {
                return response.StatusCode;
            }
        }
        /// <summary>
        /// The tokens are cleared once any response arrives, whatever its status. IdToken is
        /// assigned first, which fires IdTokenChanged. If the send throws, both tokens are kept.
        /// </summary>
        public async Task Logout(CancellationToken cancelationToken = default(CancellationToken))
        {
            var jObject = new JObject();
            jObject.Add(Constants.FieldRefreshToken, RefreshToken);

            var contentFactory = new ContentFactory();
            using (HttpContent content = contentFactory.CreateStringContent(jObject))
            using (HttpResponseMessage response = await SendAsync(Constants.EndPointLogout, HttpMethod.Post, content, cancelationToken))
            {
                RefreshToken = IdToken = string.Empty;
            }
        }
        /// <summary>
        /// A non-success status throws, and a reply with no eligible key gives false.
        /// </summary>
        public async Task<bool> GetIsLicenseValidAsync(CancellationToken cancelationToken = default(CancellationToken))
        {
            var res = false;

            JObject query = new JObject();
            query.Add(Constants.FieldProductVersion, Constants.ProductVersionSnapCollaboration);

            using (HttpContent content = new ContentFactory().CreateStringContent(query))
            using (HttpResponseMessage response = await SendAsync(Constants.EndPointSubscriptionInfo, HttpMethod.Post, content, cancelationToken))
            {
                response.EnsureSuccessStatusCode();

                string responseContent = await response.Content.ReadAsStringAsync();
                res = JObject.Parse(responseContent)[Constants.FieldEligible]?.ToObject<bool>() ?? false;
            }

            return res;
        }

        #endregion API

        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Only the HttpClient is released. Any later call through SendAsync fails, because
        /// m_httpClient is then null.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                m_httpClient?.Dispose();
                m_httpClient = null;
            }
        }
        /// <summary>
        /// On 401 renews the identity token once and, only if renewal returned 200, sends one fresh
        /// request with the new header. A request message cannot be sent twice, hence the second
        /// CreateRequest. The retry sends a copy of the content taken before the first send, as
        /// .NET Framework's HttpClient disposes the content once sent. The caller owns and must
        /// dispose the returned response.
        /// </summary>
        internal async Task<HttpResponseMessage> SendAsync(
            string endPoint, HttpMethod httpMethod, HttpContent content = null, CancellationToken cancelationToken = default(CancellationToken))
        {
            HttpResponseMessage response;
            HttpContent retryContent = null;
            if (content != null)
            {
                // The whole body, including any attachment stream, is read into memory before the
                // first send.
                retryContent = new ByteArrayContent(await content.ReadAsByteArrayAsync());
                foreach (var header in content.Headers)
                {
                    // Copies headers such as Content-Type with its multipart boundary and the
                    // hand-built Content-Disposition as they are, without validation.
                    retryContent.Headers.TryAddWithoutValidation(header.Key, header.Value);
                }
            }
            // Send request
            using (var request = CreateRequest(endPoint, httpMethod, content))
            {
                response = await m_httpClient.SendAsync(request, cancelationToken);
                // Send again if the token has been updated
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    // If renewal does not return 200, the first 401 response is returned as is.
                    HttpStatusCode updateIdTokenResult = await UpdateIdTokenAsync(cancelationToken);
                    if (updateIdTokenResult == HttpStatusCode.OK)
                    {
                        // CreateRequest reads IdToken again, so the retry carries the token that
                        // was just stored.
                        using (var secondRequest = CreateRequest(endPoint, httpMethod, retryContent))
                        {
                            response = await m_httpClient.SendAsync(secondRequest, cancelationToken);
                        }
                    }
                }
            }
            return response;
        }
        /// <summary>
        /// Posts through the HttpClient directly rather than through SendAsync, so this request has
        /// no ID-Token header and a 401 here cannot start another renewal. On a 200, the token is
        /// replaced only if the reply holds id_token, and a non-JSON reply throws
        /// HttpRequestException. Any other status is returned to the caller unchanged.
        /// </summary>
        private async Task<HttpStatusCode> UpdateIdTokenAsync(CancellationToken cancelationToken = default(CancellationToken))
        {
            var body = new JObject();
            body.Add(Constants.FieldRefreshToken, JValue.CreateString(RefreshToken));

            var contentFactory = new ContentFactory();
            using (var content = contentFactory.CreateStringContent(body))
            {
                HttpResponseMessage response = await m_httpClient.PostAsync(Constants.EndPointNewToken, content, cancelationToken);
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    string responseContent = await response.Content.ReadAsStringAsync();
                    JObject result = null;

                    try
                    {
                        result = JObject.Parse(responseContent);

                        if (result != null && result[Constants.FieldIdToken] != null)
                        {
                            IdToken = result[Constants.FieldIdToken].Value<string>();
                        }
                    }
                    catch (JsonReaderException)
                    {
                        HttpResponseMessage ex = new HttpResponseMessage(HttpStatusCode.BadRequest);
                        throw new HttpRequestException(ex.ReasonPhrase);
                    }
                }
                return response.StatusCode;
            }
        }
        private void InitHttpClient()
        {
            m_httpClient.BaseAddress = RestApiAddress;
            m_httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue(Constants.MediaTypeJson));
        }
        /// <summary>
        /// The endpoint stays relative and is resolved against BaseAddress. The header is left off
        /// when the token is empty, as it is after Logout.
        /// </summary>
        private HttpRequestMessage CreateRequest(string endPoint, HttpMethod httpMethod, HttpContent content = null)
        {
            HttpRequestMessage request = new HttpRequestMessage(httpMethod, endPoint);
            if (content != null)
            {
                request.Content = content;
            }
            if (!string.IsNullOrEmpty(IdToken))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue(Constants.HeaderIdToken, IdToken);
            }
            return request;
        }
        #endregion Methods
    }
}
