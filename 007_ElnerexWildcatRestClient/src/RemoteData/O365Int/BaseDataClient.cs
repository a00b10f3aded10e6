/*
 * Signs a Microsoft 365 client in through MSAL and calls Microsoft Graph as that user. The
 * GraphServiceClient is built lazily over a bearer-token provider that asks TokenProvider for each
 * token. The default provider, MsalGraphClientTokenProvider, reads and writes the shared
 * BaseDataClientTokens, so the serialized token cache, account id and tenant id stay on the client
 * after every token request. InitAsync must run before the user is known: it reads the signed-in
 * user through Graph's Me endpoint, which triggers the first token request, and raises
 * SessionChanged once for a new session. Logout clears the tokens and the cached Graph client and
 * provider, so the next call starts a fresh sign-in.
 */
using Elnerex.IO.Log;
using Elnerex.Wildcat.RestClient.RemoteFiles;
using Microsoft.Graph;
using Microsoft.Identity.Client;
using Microsoft.Kiota.Abstractions.Authentication;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// What a signed-in Microsoft 365 client keeps of its sign-in: the serialized token cache, the
    /// account it belongs to and that account's tenant.
    /// </summary>
    internal class BaseDataClientTokens
    {
        /// <summary>
        /// Base64 of the MSAL v3 token cache, written by the MSAL provider after each cache change
        /// and read before each access; null or empty means MSAL starts from an empty cache.
        /// </summary>
        internal string TokenStream { get; set; }
        /// <summary>
        /// MSAL home account identifier used to find the cached account for silent sign-in;
        /// InitAsync falls back to the Graph user id only when it is still empty.
        /// </summary>
        internal string AccountId { get; set; }
        /// <summary>
        /// Tenant of the last token taken; CredentialType compares it to the personal tenant.
        /// </summary>
        internal string TenantId { get; set; }
    }

    /// <summary>
    /// The base of the To Do and Planner clients: the sign-in (MSAL, through the token provider),
    /// the Graph client, the signed-in user and the queries.
    /// </summary>
    public abstract class BaseDataClient<TQuery> : IBaseDataClient<TQuery> where TQuery : BaseItem, IBaseQuery
    {
        /// <summary>
        /// The tenant of personal Microsoft accounts.
        /// </summary>
        private const string c_personalTenantId = "9188040d-6c67-4c5b-b112-36a304b66dad";

        /// <summary>
        /// Lets only one InitAsync read the user at a time, so concurrent callers don't both create
        /// a session and raise SessionChanged twice.
        /// </summary>
        private readonly SemaphoreSlim m_initSemaphore = new SemaphoreSlim(1, 1);
        private GraphServiceClient m_graphClient;
        /// <summary>
        /// Built on first use by TokenProvider; cleared by Logout and replaced by the TokenProvider
        /// setter.
        /// </summary>
        private IGraphClientTokenProvider m_tokenProvider;

        private protected BaseDataClient()
        {
        }

        #region IRemoteDataClient Members

        public IRemoteDataClientHost Host { get; set; }

        public abstract RemoteDataSiteInformation SiteInformation { get; }

        public abstract string Name { get; set; }

        public string AccountName => CurrentUser?.Login;

        public bool IsLoggedIn => CurrentUser != null;

        public abstract JObject Settings { get; }

        public abstract Stream ImageStream { get; }

        public event EventHandler SessionChanged;

        public event EventHandler UiLoggedOut;

        public abstract bool ShowLoginUi();

        public void Logout()
        {
            // The token cache goes with the account, so the next sign-in asks for the user again.
            Tokens.TokenStream = null;
            Tokens.AccountId = null;
            Tokens.TenantId = null;
            // With CurrentUser null, IsLoggedIn turns false and the next InitAsync reads the user
            // again and raises SessionChanged.
            CurrentUser = null;
            // Dropping the Graph client and provider makes the next GraphClient access build a new
            // MSAL application with no token cache and no account, so MSAL has to ask the user
            // interactively.
            m_graphClient = null;
            m_tokenProvider = null;
            // SessionChanged is raised before UiLoggedOut, and both fire even when nobody was
            // signed in.
            SessionChanged?.Invoke(this, EventArgs.Empty);
            UiLoggedOut?.Invoke(this, EventArgs.Empty);
        }

        public abstract JObject AddQuery();

        public abstract JObject EditQuery(JObject queryObject);

        public abstract Task<JToken> EditItemAsync(JObject itemData, JObject queryObject, CancellationToken cancellationToken);

        public abstract Task<JToken> RefreshQueryAsync(JObject queryObject, CancellationToken cancellationToken);

        public abstract Task<JToken> RefreshItemAsync(string itemId, JObject queryObject, CancellationToken cancellationToken);

        /// <summary>
        /// Tasks carry no icons of their own.
        /// </summary>
        public virtual Task<JToken> DownloadIconAsync(string iconUrl, string tempPath, CancellationToken cancellationToken) =>
            Task.FromResult<JToken>(null);

        public virtual Task<JToken> GetUsersAsync(JObject queryObject, CancellationToken cancellationToken) =>
            Task.FromResult<JToken>(null);

        #endregion

        #region IBaseDataClient Members

        public IEnumerable<TQuery> Queries { get; set; } = Enumerable.Empty<TQuery>();

        public RemoteUser CurrentUser { get; private set; }

        /// <summary>
        /// Before any token is taken, TenantId is null, which reads as Business.
        /// </summary>
        public EmjCredentialType CredentialType =>
            Tokens.TenantId == c_personalTenantId ? EmjCredentialType.Personal : EmjCredentialType.Business;

        #endregion

        /// <summary>
        /// Scopes are read when the MSAL provider is built, so setting them after the first
        /// TokenProvider access doesn't reach that provider.
        /// </summary>
        internal string[] Scopes { get; set; } = Array.Empty<string>();

        internal BaseDataClientTokens Tokens { get; } = new BaseDataClientTokens();

        /// <summary>
        /// Hands out the access token of the signed-in user; MSAL unless another provider is set.
        /// </summary>
        internal IGraphClientTokenProvider TokenProvider
        {
            // The window callback is kept rather than its value, so the host's window at the time
            // of an interactive prompt is used; with no host, MSAL gets IntPtr.Zero.
            get => m_tokenProvider ??= new MsalGraphClientTokenProvider(Tokens, Scopes, () => Host?.HostHWND ?? IntPtr.Zero);
            set
            {
                m_tokenProvider = value;
                // The Graph client captured the previous provider, so it is dropped and rebuilt on
                // next use over the new one.
                m_graphClient = null;
            }
        }

        /// <summary>
        /// Each request asks GraphAccessTokenProvider for a token, which goes to TokenProvider as
        /// it was when this client was built.
        /// </summary>
        internal GraphServiceClient GraphClient => m_graphClient ??= new GraphServiceClient(
            GraphClientFactory.Create(finalHandler: new HttpClientHandler()),
            new BaseBearerTokenAuthenticationProvider(new GraphAccessTokenProvider(TokenProvider)),
            BaseDataClientSettings.GraphBaseUrl);

        /// <summary>
        /// Signs in (once) and reads the user; SessionChanged tells of a new session.
        /// </summary>
        internal async Task InitAsync()
        {
            var started = false;
            // Not cancellable: a waiting caller stays queued until the running sign-in ends.
            await m_initSemaphore.WaitAsync().ConfigureAwait(false);
            try
            {
                // A second caller, having waited for the first, finds the user set and returns
                // without a Graph call or an event.
                if (CurrentUser == null)
                {
                    // This first Graph call makes the token provider sign in, silently or
                    // interactively, and may throw; the exception then leaves CurrentUser null and
                    // goes to the caller, with the semaphore released in finally.
                    var me = await GraphClient.Me.GetAsync().ConfigureAwait(false);
                    // Login prefers the user principal name and uses the mail address when it is
                    // missing.
                    CurrentUser = new RemoteUser(me.Id)
                    {
                        Name = me.DisplayName,
                        Login = me.UserPrincipalName ?? me.Mail
                    };
                    // The MSAL provider has normally stored the home account id during the token
                    // request above; this fills the id only when it is still empty.
                    if (string.IsNullOrEmpty(Tokens.AccountId))
                    {
                        Tokens.AccountId = me.Id;
                    }
                    started = true;
                }
            }
            finally
            {
                m_initSemaphore.Release();
            }

            // The event is raised after the semaphore is released, so a handler that calls
            // InitAsync again doesn't block on it.
            if (started)
            {
                SessionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// As InitAsync, but a failed sign-in is logged and answers false.
        /// </summary>
        internal async Task<bool> TryInitAsync(CancellationToken cancellationToken)
        {
            try
            {
                // Cancellation is checked only here; InitAsync itself takes no token.
                cancellationToken.ThrowIfCancellationRequested();
                await InitAsync().ConfigureAwait(false);
                return true;
            }
            catch (OperationCanceledException)
            {
                // Rethrown so that cancellation reaches the caller instead of being logged as a
                // failed sign-in.
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(TryInitAsync));
                return false;
            }
        }

        internal void LogError(Exception e, string context)
        {
            // The logged source is the runtime type's name plus the context; for example, a
            // subclass Foo failing in TryInitAsync logs as Foo.TryInitAsync.
            ClientLogManager.LogExceptionAsError(e, "RemoteData", GetType().Name + "." + context);
        }

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
        }

        private protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Once the semaphore is disposed, any later InitAsync call fails on it.
                m_initSemaphore.Dispose();
                m_graphClient?.Dispose();
                m_graphClient = null;
            }
        }

        #endregion

        /// <summary>
        /// Hands the token provider's token to the Graph client's bearer authentication.
        /// </summary>
        private sealed class GraphAccessTokenProvider : IAccessTokenProvider
        {
            private readonly IGraphClientTokenProvider m_provider;

            internal GraphAccessTokenProvider(IGraphClientTokenProvider provider) => m_provider = provider;

            public AllowedHostsValidator AllowedHostsValidator { get; } = new AllowedHostsValidator();

            /// <summary>
            /// The request uri and context are ignored: every Graph request gets the signed-in
            /// user's token from the same provider, with the default five-minute refresh margin.
            /// </summary>
            public Task<string> GetAuthorizationTokenAsync(Uri uri, Dictionary<string, object> additionalAuthenticationContext = null, CancellationToken cancellationToken = default) =>
                m_provider.GetTokenForUserAsync(cancellationToken);
        }
    }

    /// <summary>
    /// The MSAL sign-in of a public client: silently from the token cache kept in the client's
    /// settings, else interactively over the host window.
    /// </summary>
    internal sealed class MsalGraphClientTokenProvider : IGraphClientTokenProvider
    {
        private readonly BaseDataClientTokens m_tokens;
        private readonly string[] m_scopes;
        private readonly Func<IntPtr> m_parentWindow;
        /// <summary>
        /// Created once, on the first token request, and reused, so its cache hooks stay bound to
        /// these tokens.
        /// </summary>
        private IPublicClientApplication m_application;

        internal MsalGraphClientTokenProvider(BaseDataClientTokens tokens, string[] scopes, Func<IntPtr> parentWindow)
        {
            m_tokens = tokens;
            m_scopes = scopes;
            m_parentWindow = parentWindow;
        }

        public async Task<string> GetTokenForUserAsync(CancellationToken cancellationToken, int refreshTokenIfExpiredIn = 5)
        {
            // With no stored account id, the silent call below runs without an account.
            var application = m_application ??= BuildApplication();
            var account = string.IsNullOrEmpty(m_tokens.AccountId)
                ? null
                : await application.GetAccountAsync(m_tokens.AccountId).ConfigureAwait(false);

            AuthenticationResult result;
            try
            {
                // MsalUiRequiredException, from this silent call or from the forced refresh, falls
                // through to the interactive prompt below; other failures go to the caller.
                result = await application.AcquireTokenSilent(m_scopes, account).ExecuteAsync(cancellationToken).ConfigureAwait(false);
                // A token about to expire is refreshed now rather than failing in the middle of a job.
                if (result.ExpiresOn - DateTimeOffset.UtcNow < TimeSpan.FromMinutes(refreshTokenIfExpiredIn))
                {
                    // Example with the default margin of 5: a token expiring in 3 minutes gives 3
                    // < 5, so a second silent call forces a new token; one with 40 minutes left is
                    // used as is.
                    result = await application.AcquireTokenSilent(m_scopes, account).WithForceRefresh(true)
                        .ExecuteAsync(cancellationToken).ConfigureAwait(false);
                }
            }
            catch (MsalUiRequiredException)
            {
                // The interactive sign-in takes no account hint, so the user may pick any account,
                // and the ids stored below then follow that choice.
                result = await application.AcquireTokenInteractive(m_scopes)
                    .WithParentActivityOrWindow(m_parentWindow())
                    .ExecuteAsync(cancellationToken).ConfigureAwait(false);
            }

            // Stored after every success, silent or interactive, so later silent calls and
            // CredentialType use the account just used; a result without an account clears
            // AccountId.
            m_tokens.AccountId = result.Account?.HomeAccountId?.Identifier;
            m_tokens.TenantId = result.TenantId;
            return result.AccessToken;
        }

        private IPublicClientApplication BuildApplication()
        {
            // The work-and-personal audience lets both kinds of account sign in, which is why the
            // tenant id decides CredentialType.
            var application = PublicClientApplicationBuilder.Create(BaseDataClientSettings.ClientId)
                .WithAuthority(AzureCloudInstance.AzurePublic, AadAuthorityAudience.AzureAdAndPersonalMicrosoftAccount)
                .WithDefaultRedirectUri()
                .Build();
            // Before each cache access, the stored Base64 cache is loaded into MSAL; an empty
            // value leaves the cache as it is.
            application.UserTokenCache.SetBeforeAccess(args =>
            {
                if (!string.IsNullOrEmpty(m_tokens.TokenStream))
                {
                    args.TokenCache.DeserializeMsalV3(Convert.FromBase64String(m_tokens.TokenStream));
                }
            });
            // After each access that changed the cache, the whole cache is written back, so
            // Tokens.TokenStream holds the latest tokens and accounts.
            application.UserTokenCache.SetAfterAccess(args =>
            {
                if (args.HasStateChanged)
                {
                    m_tokens.TokenStream = Convert.ToBase64String(args.TokenCache.SerializeMsalV3());
                }
            });
            return application;
        }
    }
}
