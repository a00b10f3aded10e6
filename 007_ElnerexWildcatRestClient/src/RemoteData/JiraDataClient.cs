/*
 * Connects the application to one Jira site, either Jira Cloud or an on-premises Data Center,
 * through OAuth tokens and the v2 REST API. It shows sign-in, import and paywall dialogs, and
 * turns filter search results into nested JSON topics, grouped, flat or as a tree. The
 * constructors build a generic HttpClient and then apply saved settings or site information;
 * BuildApiClients then creates the token-endpoint client and the bearer-authenticated API client.
 * Most data calls go through InitAsync first, which, under a semaphore, refreshes tokens, reads
 * the signed-in user and may open the login dialog. Public entry points also check the host
 * license. Tokens, Resource, the field-description cache, the cached license task and the
 * postponed-user-read flag are shared by all of these paths.
 */
using Elnerex.IO.Log;
using Elnerex.IO.Utilities;
using Elnerex.UI.Controls;
using Elnerex.Wildcat.RestClient.RemoteFiles;
using Elnerex.Wildcat.RestClient.Utils;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
   /// <summary>
   /// One instance serves one Jira site. Its three HttpClients and the init semaphore are released
   /// in Dispose, and setting Host wires it to the host's license events.
   /// </summary>
   public class JiraDataClient : IJiraRemoteDataClient, IRemoteDataClient, IDisposable
   {
      #region Properties

      /// <summary>
      /// Filled from the serverInfo "baseUrl" in ReadUserDataAsync and passed to the topic mappings
      /// to build issue links. It stays empty until user data has been read.
      /// </summary>
      internal string BaseUrl { get; set; } = string.Empty;

      /// <summary>
      /// Read from the "emailAddress" of the "myself" response and cleared by Logout. A non-empty
      /// value alone makes IsLoggedIn true.
      /// </summary>
      internal string AccountEmail { get; set; } = string.Empty;

      /// <summary>
      /// Taken from "accountId" when the response has one, otherwise from "key", so on-premises
      /// sites still get an identifier here.
      /// </summary>
      internal string AccountId { get; set; } = string.Empty;

      /// <summary>
      /// Replaced after sign-in and after each successful refresh. It is reset to Empty by Logout
      /// and when the token endpoint answers 400, 401 or 403.
      /// </summary>
      internal JiraTokens Tokens { get; set; } = JiraTokens.Empty;


      /// <summary>
      /// Get-only, so the same cache object lives as long as the client. It is emptied whenever
      /// settings, site information or tokens change.
      /// </summary>
      internal DataCache Cache { get; } = new DataCache();

      /// <summary>
      /// Holds only the site's field list. Null means it has not been loaded yet, or was dropped by
      /// Clean.
      /// </summary>
      internal class DataCache
      {
         internal IEnumerable<JiraFieldDescription>? FieldDescriptions { get; set; } = null;

         /// <summary>
         /// Forces the next LoadAllFieldDescriptionsAsync to fetch the field list from the server
         /// again.
         /// </summary>
         internal void Clean()
         {
            FieldDescriptions = null;
         }
      }

      #endregion

      #region Implement IJiraRemoteDataClient

      /// <summary>
      /// Carries the connection type, site id, URL and the on-premises client credentials. Nearly
      /// every branch in this class switches on its ConnectionType.
      /// </summary>
      public JiraResource Resource { get; set; } = JiraResource.Empty;

      /// <summary>
      /// Written back into the serialized settings by GetClientSettings, and replaced when settings
      /// are restored.
      /// </summary>
      public IEnumerable<JiraQuery> Queries { get; set; } = Enumerable.Empty<JiraQuery>();

      /// <summary>
      /// Initial count of 1, so only one caller at a time runs the token exchange and user-data
      /// read inside InitAsync. Later callers wait, then see the refreshed state.
      /// </summary>
      private readonly SemaphoreSlim m_initSemaphore = new SemaphoreSlim(1);

      /// <summary>
      /// The generic client exists before any settings are applied. User data is marked as
      /// postponed so the first InitAsync reads the account and server info.
      /// </summary>
      private JiraDataClient()
      {
         this.BuildGeneralClient();
         this.m_readUserDataPostponed = true;
      }

      /// <summary>
      /// Restores tokens, resource and queries from the JSON produced by Settings. A malformed
      /// object is logged and leaves the defaults in place rather than throwing.
      /// </summary>
      public JiraDataClient(JObject settings) : this()
      {
         this.SetClientSettings(settings);
      }

      /// <summary>
      /// Starts from a bare site description (type, URL, id). The user must still sign in before
      /// tokens exist.
      /// </summary>
      public JiraDataClient(RemoteDataSiteInformation siteInformation) : this()
      {
         this.SetSiteInformation(siteInformation);
      }

      #endregion

      #region Client Settings and Info

      /// <summary>
      /// Computed on every access from Resource.ConnectionType, so changing the connection type
      /// changes the credentials used in ExchangeTokenAsync.
      /// </summary>
      internal string ClientId { get => this.GetClientId(); }

      internal string ClientSecret { get => this.GetClientSecret(); }

      /// <summary>
      /// Chosen per connection type. It is an empty array for any type other than Cloud or
      /// OnPremises.
      /// </summary>
      internal string[] Scopes { get => this.GetClientScopes(); }

      /// <summary>
      /// Sent as redirect_uri in both the Cloud JSON and the on-premises form refresh requests.
      /// </summary>
      internal static string RedirectUri { get => "http://localhost/oauth/redirect"; }

      /// <summary>
      /// Base of the Cloud token endpoint. ExchangeTokenAsync posts to "token" relative to it.
      /// </summary>
      internal static string JiraCloudOAuthBaseUri { get => "https://auth.atlassian.com/oauth/"; }

      /// <summary>
      /// The Cloud API base. BuildApiClients appends the site id and then JiraRestApiPath.
      /// </summary>
      internal static string JiraCloudApiBaseUri { get => "https://api.atlassian.com/ex/jira/"; }

      /// <summary>
      /// Appended to the API base for both connection types. Every relative request path in this
      /// class, such as "myself" or "filter/{id}", resolves under it.
      /// </summary>
      internal static string JiraRestApiPath { get => "/rest/api/2/"; }

      /// <summary>
      /// On-premises OAuth path, appended to the site URL to form the token client's base address.
      /// </summary>
      internal static string JiraRestAuthPath { get => "/rest/oauth2/latest/"; }

      /// <summary>
      /// Added by AddBuiltInFields to any explicit field list, so every issue returned still
      /// carries its id and key.
      /// </summary>
      private static readonly string[] c_builtInFields = new[] { "id", "key" };

      /// <summary>
      /// Owner window handle for the WPF dialogs. It is zero when no host is attached.
      /// </summary>
      internal nint HostWND => this.Host?.HostHWND ?? IntPtr.Zero;

      /// <summary>
      /// Scope set requested for on-premises sites. GetClientScopes returns it for OnPremises.
      /// </summary>
      private static readonly string[] c_JiraDataCenterScopes = new[] { "ADMIN" };

      /// <summary>
      /// Scopes for Atlassian Developer Console.
      /// </summary>
      private static readonly string[] c_JiraCloudScopes = new[] { "read:me", "read:jira-user", "read:jira-work", "write:jira-work", "manage:jira-configuration", "offline_access" };

      private const string c_JiraCloudClientId = "YOUR_JIRA_CLOUD_CLIENT_ID";

      private const string c_JiraCloudClientSecret = "YOUR_JIRA_CLOUD_CLIENT_SECRET";

      /// <summary>
      /// Matches attachment content or thumbnail paths of any API version and captures the numeric
      /// id in group 1. For example "/rest/api/2/attachment/thumbnail/10001" yields "10001".
      /// </summary>
      private static readonly Regex c_attachmentPathId = new Regex(@"/rest/api/\d+/attachment/(?:content|thumbnail)/(\d+)/?", RegexOptions.IgnoreCase);
      /// <summary>
      /// Names and values for the feedback event sent after the paywall dialog closes, recording
      /// whether view pricing was clicked.
      /// </summary>
      private const string c_feedbackPaywallEvent = "feature.jira-paywall-displayed";
      private const string c_feedbackViewPricingParam = "clicked.view-pricing";
      private const string c_feedbackValueTrue = "true";
      private const string c_feedbackValueFalse = "false";

      /// <summary>
      /// Drops the cached license request so the next GetLicenseValid asks the license service
      /// again.
      /// </summary>
      private void OnLicenseChanged(object? sender, EventArgs e)
      {
         this.m_licenseTask = null;
      }

      /// <summary>
      /// Setting Host to null goes through the Host setter, which detaches OnLicenseChanged from
      /// the current host's license.
      /// </summary>
      private void Dispose(bool disposing)
      {
         if (disposing)
         {
            this.m_initSemaphore?.Dispose();
            this.m_httpGenericClient?.Dispose();
            this.m_httpAuthOAuthClient?.Dispose();
            this.m_httpApiResourceClient?.Dispose();
            this.Host = null;
         }
      }

      public void Dispose()
      {
         // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
         this.Dispose(disposing: true);
      }

      /// <summary>
      /// Subscribes only when the host exposes an IApplicationLicense. The cached license result is
      /// dropped in either case, because it belonged to the previous host.
      /// </summary>
      private void SubscribeHostEvents()
      {
         if (this.Host?.License is IApplicationLicense lic)
         {
            lic.LicenseChanged += this.OnLicenseChanged;
         }
         this.m_licenseTask = null;
      }

      /// <summary>
      /// Mirror of SubscribeHostEvents. It is called before m_host changes so the handler is
      /// removed from the same license it was added to.
      /// </summary>
      private void UnsubscribeHostEvents()
      {
         if (this.Host?.License is IApplicationLicense lic)
         {
            lic.LicenseChanged -= this.OnLicenseChanged;
         }
         this.m_licenseTask = null;
      }

      /// <summary>
      /// Raised after a sign-in completes, after a token refresh that yields a valid access token,
      /// and on Logout.
      /// </summary>
      public event EventHandler? SessionChanged;

      /// <summary>
      /// Raised only from Logout, after SessionChanged.
      /// </summary>
      public event EventHandler? UiLoggedOut;

      /// <summary>
      /// Up to 10 concurrent page requests for paged loads. Pages hold 50 items in general and 10
      /// for on-premises issue searches with expansions. Loads stop at 500 items.
      /// </summary>
      private const int c_maxParallelRequests = 10;
      private const int c_maxPageSize = 50;
      private const int c_maxPageSizeForHeavyRequest = 10;
      private const int c_maxItemCount = 500;

      /// <summary>
      /// Switching hosts detaches the license handler from the old host before attaching to the new
      /// one. Assigning the same host again does nothing.
      /// </summary>
      public IRemoteDataClientHost? Host
      {
         get => this.m_host;
         set
         {
            if (this.m_host != value)
            {
               this.UnsubscribeHostEvents();
               this.m_host = value;
               this.SubscribeHostEvents();
            }
         }
      }

      /// <summary>
      /// Built fresh on each read from the current Resource.
      /// </summary>
      public RemoteDataSiteInformation SiteInformation { get => this.GetSiteInformation(); }

      #region Helpers

      // Update site information

      private JObject GetClientSettings()
      {
         // Tokens, resource and a snapshot of Queries are serialized together. The Settings
         // property rebuilds this object on every read.
         var clientSettings = new JiraClientSerializationSettings()
         {
            Tokens = this.Tokens,
            Resource = this.Resource,
            Queries = this.Queries.ToList(),
         };

         return clientSettings.Serialize();
      }

      /// <summary>
      /// Cloud sites use the built-in client id, on-premises sites use the one stored in Resource,
      /// and any other type gets an empty string.
      /// </summary>
      private string GetClientId()
      {
         var id = string.Empty;
         switch (this.Resource.ConnectionType)
         {
            case EmjRemoteConnectionType.Cloud:
               id = JiraDataClient.c_JiraCloudClientId;
               break;
            case EmjRemoteConnectionType.OnPremises:
               id = this.Resource?.ClientId ?? string.Empty;
               break;
         }
         return id;
      }

      /// <summary>
      /// Same selection as GetClientId, applied to the client secret.
      /// </summary>
      private string GetClientSecret()
      {
         var id = string.Empty;
         switch (this.Resource.ConnectionType)
         {
            case EmjRemoteConnectionType.Cloud:
               id = JiraDataClient.c_JiraCloudClientSecret;
               break;
            case EmjRemoteConnectionType.OnPremises:
               id = this.Resource?.ClientSecret ?? string.Empty;
               break;
         }
         return id;
      }

      private string[] GetClientScopes()
      {
         var scopes = Array.Empty<string>();
         switch (this.Resource.ConnectionType)
         {
            case EmjRemoteConnectionType.Cloud:
               scopes = JiraDataClient.c_JiraCloudScopes;
               break;
            case EmjRemoteConnectionType.OnPremises:
               scopes = JiraDataClient.c_JiraDataCenterScopes;
               break;
         }
         return scopes;
      }

      /// <summary>
      /// Replaces tokens, resource and queries wholesale, then invalidates cached fields and defers
      /// the user read to the next InitAsync. API clients are built only when a site id exists;
      /// without one, InitAsync finds no API client and starts a token exchange.
      /// </summary>
      private void SetClientSettings(JObject jsonSettings)
      {
         try
         {
            var clientSettings = JiraClientSerializationSettings.Deserialize(jsonSettings);
            this.Tokens = clientSettings.Tokens;
            this.Resource = clientSettings.Resource;
            this.Queries = clientSettings.Queries;
            this.Cache.Clean();
            this.m_readUserDataPostponed = true;
            if (!string.IsNullOrEmpty(this.Resource.Id))
            {
               this.BuildApiClients();
            }
         }
         catch (Exception e)
         {
            this.LogError(e);
         }
      }

      /// <summary>
      /// Unlike SetClientSettings, this edits the existing Resource in place. The URL is kept only
      /// when absolute and the id only when non-empty, so earlier values survive a partial update.
      /// </summary>
      private void SetSiteInformation(RemoteDataSiteInformation siteInformation)
      {
         try
         {
            this.Resource.ConnectionType = siteInformation.ConnectionType;
            if (siteInformation.SiteUri?.IsAbsoluteUri ?? false)
            {
               this.Resource.Url = siteInformation.SiteUri.AbsoluteUri;
            }
            if (!string.IsNullOrEmpty(siteInformation.SiteId))
            {
               this.Resource.Id = siteInformation.SiteId;
            }
            this.Cache.Clean();
            this.m_readUserDataPostponed = true;
            if (!string.IsNullOrEmpty(this.Resource.Id))
            {
               this.BuildApiClients();
            }
         }
         catch (Exception e)
         {
            this.LogError(e);
         }
      }

      /// <summary>
      /// SiteUri is null when the stored URL is not a well-formed absolute URI. A null Resource
      /// falls back to Cloud and an empty id.
      /// </summary>
      private RemoteDataSiteInformation GetSiteInformation()
      {
         var siteInformation = new RemoteDataSiteInformation()
         {
            ConnectionType = this.Resource?.ConnectionType ?? EmjRemoteConnectionType.Cloud,
            SiteUri = Uri.IsWellFormedUriString(this.Resource?.Url ?? string.Empty, UriKind.Absolute) ? new Uri(this.Resource!.Url) : null,
            SiteId = this.Resource?.Id ?? string.Empty,
         };

         return siteInformation;
      }

      /// <summary>
      /// Keeps the caller's order and appends only the missing built-in fields. For example
      /// ["summary","key"] becomes ["summary","key","id"]. Duplicates already present in the input
      /// are kept.
      /// </summary>
      private List<string> AddBuiltInFields(IEnumerable<string> fields)
      {
         var newFields = new List<string>(fields);
         newFields.AddRange(c_builtInFields.Where(f => !newFields.Contains(f)));
         return newFields;
      }

      #endregion

      #region Authentification

      public string Name
      {
         // A null resource name falls back to the localized default Jira name.
         get => Resource.Name ?? Elnerex.Wildcat.RestClient.Properties.Resources.JiraName;
         set => Resource.Name = value;
      }

      public string AccountName => AccountEmail;

      /// <summary>
      /// A stored refresh token counts as logged in even before InitAsync has read the account
      /// email.
      /// </summary>
      public bool IsLoggedIn => Tokens.HasRefreshToken || !string.IsNullOrEmpty(AccountEmail);

      public JObject Settings => GetClientSettings();

      public Stream ImageStream => ResoureUtilities.GetEmbeddedResourceStream("JiraSiteBig.png");

      /// <summary>
      /// Checks the license first, showing the paywall when it is invalid, then opens the sign-in
      /// dialog for the connection type. The dialog receives CompleteSignInAsync to apply the new
      /// tokens. The method returns true only when the dialog closes with a true result.
      /// </summary>
      public bool ShowLoginUi()
      {
         var result = false;
         RestSyncronizationContext.SetSynchronizationContext();

         if (!GetLicenseValid(true))
         {
            return result;
         }

         switch (Resource.ConnectionType)
         {
            case EmjRemoteConnectionType.Cloud:
               var cloudSignInWindow = new JiraCloudSignInWindow(this, HostWND, CompleteSignInAsync);
               if (cloudSignInWindow.ShowDialog() ?? false)
               {
                  result = true;
               }
               break;
            case EmjRemoteConnectionType.OnPremises:
               var dataCenterSignInWindow = new JiraDataCenterSignInWindow(this, HostWND, CompleteSignInAsync);
               if (dataCenterSignInWindow.ShowDialog() ?? false)
               {
                  result = true;
               }
               break;
         }

         return result;
      }

      /// <summary>
      /// Clears only tokens and email. Resource and the existing HttpClients stay, so IsLoggedIn
      /// turns false and the next InitAsync tries a token exchange, which finds no refresh token.
      /// </summary>
      public void Logout()
      {
         Tokens = JiraTokens.Empty;
         AccountEmail = string.Empty;
         SessionChanged?.Invoke(this, EventArgs.Empty);
         UiLoggedOut?.Invoke(this, EventArgs.Empty);
      }

      /// <summary>
      /// Sign in and exchange refresh token for access tokens
      /// </summary>
      /// <returns>True if the API client is ready.</returns>
      private async Task<bool> InitAsync(bool canShowUi = true)
      {
         // Waits here before any token or user-data work. CompleteSignInAsync does not take this
         // semaphore, so the login dialog can run it while InitAsync still holds it.
         await m_initSemaphore.WaitAsync();
         try
         {
            RestSyncronizationContext.SetSynchronizationContext();
            // An exchange is needed when no API client has been built yet or the access token is
            // no longer valid. The decision is kept so the postponed-read step below can tell
            // which path ran.
            var needTokenExchange = this.m_httpApiResourceClient == null || !this.Tokens.IsAccessTokenValid;
            if (needTokenExchange)
            {
               try
               {
                  // Does nothing without a refresh token. When the refresh is rejected it empties
                  // Tokens, which leads to the login step below.
                  await this.ExchangeTokenAsync();

                  // read user data only if access token is valid
                  if (Tokens.IsAccessTokenValid)
                  {
                     // The user read and SessionChanged follow only a successful refresh, so
                     // listeners see the new account data.
                     await this.ReadUserDataAsync();
                     this.SessionChanged?.Invoke(this, EventArgs.Empty);
                  }
               }
               catch (Exception e)
               {
                  this.LogError(e);
                  // Failures are logged and rethrown. The finally block still releases the
                  // semaphore.
                  throw;
               }

               // Reached when no valid token could be obtained. If the dialog is cancelled the
               // method reports false. On success CompleteSignInAsync has already built the
               // clients and read the user.
               if (!Tokens.IsAccessTokenValid & canShowUi)
               {
                  if (!this.ShowLoginUi())
                  {
                     return false;
                  }
               }
            }

            // Covers the case where tokens were still valid but settings or site information
            // changed since the last read, which set the postponed flag.
            if (this.m_readUserDataPostponed && !needTokenExchange)
            {
               await this.ReadUserDataAsync();
            }

            // Readiness is judged only by whether an API client exists.
            return this.m_httpApiResourceClient != null;
         }
         finally
         {
            m_initSemaphore?.Release();
         }
      }

      /// <summary>
      /// With no host license the result is false. Offline licenses need the Gold edition. Cloud
      /// and trial licenses ask the license service for the Jira product and use its eligibility.
      /// The paywall is shown only when the caller asks for it.
      /// </summary>
      private bool GetLicenseValid(bool showInvalidLicenseWindow = false)
      {
         var valid = false;
         if (Host?.License is IApplicationLicense license)
         {
            if (license.IsOffline)
            {
               valid = license.IsOfflineGoldEdition;
            }
            else if (license.IsCloud || license.IsTrial)
            {
               // Reuses the pending or finished license request until OnLicenseChanged, a host
               // change or a paywall purchase clears it.
               var licenseTask = this.m_licenseTask ?? license.GetCloudProductLicenseAsync(new[] { JiraDataSourceType.LicenseProduct });
               this.m_licenseTask = licenseTask;
               // While the request is still running, a modal progress form blocks the caller. A
               // continuation closes it through the synchronization context once the task
               // finishes, after which Result no longer blocks.
               if (!licenseTask.IsCompleted)
               {
                  RestSyncronizationContext.SetSynchronizationContext();
                  using var progressForm = new ProgressForm(Elnerex.Wildcat.RestClient.Properties.Resources.WaitLabel, RemoteUIUtils.LoginVisibilityDelay);
                  licenseTask.ContinueWith(t =>
                  {
                     RestSyncronizationContext.Post(_ =>
                     {
                        progressForm?.Close();
                     }, null);
                  });
                  progressForm.ShowDialog(new Win32Window(HostWND));
               }
               // A response without an entry for the Jira product leaves the license invalid.
               if (licenseTask.Result.TryGetValue(JiraDataSourceType.LicenseProduct, out var pl))
               {
                  valid = pl.IsEligible;
               }
            }
            if (!valid & showInvalidLicenseWindow)
            {
               ShowInvalidLicenseWindow();
            }

            // The paywall is a WPF window, shown from a method of its own, so that the check
            // above also runs where WPF cannot be loaded.
            void ShowInvalidLicenseWindow()
            {
               // A true dialog result means the license became valid: the cached request is
               // dropped and valid flips to true for this call. The feedback event is sent whether
               // or not the dialog succeeded.
               var windowNonEligibleLicense = new JiraInvalidLicenseWindow(license, HostWND);
               if (windowNonEligibleLicense.ShowDialog() ?? false)
               {
                  this.m_licenseTask = null;
                  valid = true;
               }
               Host?.Feedback?.SendCustomEvent(c_feedbackPaywallEvent, new Dictionary<string, string> { { c_feedbackViewPricingParam, windowNonEligibleLicense.ViewModel.IsViewPricingExecuted ? c_feedbackValueTrue : c_feedbackValueFalse } });
            }
         }
         return valid;
      }

      /// <summary>
      /// Tokens and resource must be set before BuildApiClients, which reads both for the base
      /// addresses and the bearer header. The user read then uses the freshly built API client.
      /// </summary>
      private async Task CompleteSignInAsync(JiraResource resource, JiraTokens tokens)
      {
         this.Tokens = tokens;
         this.Resource = resource;
         this.BuildApiClients();
         await this.ReadUserDataAsync();
         SessionChanged?.Invoke(this, EventArgs.Empty);
      }
      #endregion

      #endregion

      #region HttpClients

      private const int c_maxRetry = 3;

      /// <summary>
      /// The generic client serves URLs outside the site, the auth client posts to the token
      /// endpoint, and the API client carries the bearer token for REST calls.
      /// </summary>
      private HttpClient? m_httpGenericClient;
      private HttpClient? m_httpAuthOAuthClient;
      private HttpClient? m_httpApiResourceClient;
      private IRemoteDataClientHost? m_host = null;
      /// <summary>
      /// Cached license request shared across calls to GetLicenseValid. Setting it to null forces a
      /// new request.
      /// </summary>
      private Task<Dictionary<string, CloudProductLicense>>? m_licenseTask;
      /// <summary>
      /// True when account and server info must be read again. It is cleared only at the end of a
      /// successful ReadUserDataAsync.
      /// </summary>
      private bool m_readUserDataPostponed = false;

      /// <summary>
      /// Disposes any previous generic client before creating its replacement.
      /// </summary>
      private void BuildGeneralClient()
      {
         this.m_httpGenericClient?.Dispose();
         this.m_httpGenericClient = HttpClientFactory.Create(null);
      }

      /// <summary>
      /// Rebuilds both site clients from Resource and the current access token. Because the bearer
      /// header is fixed when the client is built, this must run again after every token change, as
      /// ExchangeTokenAsync and CompleteSignInAsync do.
      /// </summary>
      private void BuildApiClients()
      {
         UriBuilder? apiUrlBuilder = null;
         UriBuilder? authUrlBuilder = null;
         switch (Resource.ConnectionType)
         {
            case EmjRemoteConnectionType.Cloud:
               authUrlBuilder = new UriBuilder(JiraCloudOAuthBaseUri);
               // Cloud REST calls go through the API gateway keyed by the site id, while tokens
               // come from the shared Cloud OAuth host.
               apiUrlBuilder = new UriBuilder(JiraCloudApiBaseUri).AddPath(Resource.Id).AddPath(JiraRestApiPath);
               break;
            case EmjRemoteConnectionType.OnPremises:
               // On-premises sites serve both the token endpoint and the REST API under their own
               // URL.
               authUrlBuilder = new UriBuilder(Resource.Url).AddPath(JiraRestAuthPath);
               apiUrlBuilder = new UriBuilder(Resource.Url).AddPath(JiraRestApiPath);
               break;
         }

         // The previous API client is disposed before the replacement is assigned.
         m_httpApiResourceClient?.Dispose();
         m_httpApiResourceClient = HttpClientFactory.Create(client =>
         {
            client.BaseAddress = apiUrlBuilder.Uri;
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Tokens.AccessToken);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
         });
         m_httpAuthOAuthClient?.Dispose();
         m_httpAuthOAuthClient = HttpClientFactory.Create(client =>
         {
            client.BaseAddress = authUrlBuilder.Uri;
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
         });
      }

      /// <summary>
      /// Reads the account from "myself" and the site base URL from "serverInfo", in that order. A
      /// failing status throws before the postponed flag is cleared, so the next InitAsync tries
      /// the read again.
      /// </summary>
      private async Task<bool> ReadUserDataAsync()
      {
         using (var responseMessage = await m_httpApiResourceClient.GetAsync("myself"))
         {
            await responseMessage.EnsureJiraSuccessStatusCodeAsync();
            var user = await responseMessage.Content.ReadAsJObjectAsync();
            this.AccountId = (user["accountId"] ?? user["key"])?.ToString() ?? string.Empty;
            this.AccountEmail = user["emailAddress"]?.ToString() ?? string.Empty;
         }
         using (var responseMessage = await m_httpApiResourceClient.GetAsync("serverInfo"))
         {
            await responseMessage.EnsureJiraSuccessStatusCodeAsync();
            var serverInfo = await responseMessage.Content.ReadAsJObjectAsync();
            this.BaseUrl = serverInfo["baseUrl"]?.ToString() ?? string.Empty;
         }
         m_readUserDataPostponed = false;
         return true;
      }

      /// <summary>
      /// Loads the saved filter to get its JQL and searches with that. A filter without JQL yields
      /// null from SearchIssuesByJqlAsync.
      /// </summary>
      private async Task<Tuple<JArray, JObject>?> SearchIssuesAsync(string filterId, IEnumerable<string>? fieldIds = null, int maxIssueCount = c_maxItemCount, int startFromIssue = 0)
      {
         using (var responseMessage = await m_httpApiResourceClient.GetAsync($"filter/{filterId}"))
         {
            await responseMessage.EnsureJiraSuccessStatusCodeAsync();
            var filter = await responseMessage.Content.ReadAsJObjectAsync();
            var jql = filter["jql"]?.ToString();
            return await SearchIssuesByJqlAsync(jql, fieldIds, maxIssueCount, startFromIssue);
         }
      }

      /// <summary>
      /// Without field ids, all navigable fields are requested; otherwise id and key are added to
      /// the list. Issues from all pages are concatenated into one array, and the "names" maps,
      /// which translate field ids to display names, are merged into one object.
      /// </summary>
      private async Task<Tuple<JArray, JObject>?> SearchIssuesByJqlAsync(string? jql, IEnumerable<string>? fieldIds = null, int maxIssueCount = c_maxItemCount, int startFromIssue = 0)
      {
         if (string.IsNullOrEmpty(jql))
         {
            return null;
         }
         var fields = fieldIds == null ? new List<string> { "*navigable" } : AddBuiltInFields(fieldIds);

         // Tells the paging helpers how many items a chunk holds, namely the length of its issue
         // array.
         var chunkCollectionSize = new JiraApi.ChunkCollectionSize<Tuple<JArray, JObject>>(c => c.Item1.Count);
         // The first chunk becomes the accumulator. Later chunks append their issues to it and
         // merge their names into it.
         var mergeChunks = new JiraApi.MergeChunkCollections<Tuple<JArray, JObject>>((prevCollection, nextCollection) =>
            {
               if (prevCollection != null)
               {
                  prevCollection.Item1.AddRange(nextCollection.Item1);
                  prevCollection.Item2.Merge(nextCollection.Item2);
               }
               else
               {
                  prevCollection = nextCollection;
               }
               return prevCollection;
            });

         JArray? jsonIssues = null;
         JObject? jsonNames = null;
         switch (Resource.ConnectionType)
         {
            // Cloud uses token paging on "search/jql". An empty token is sent as null to request
            // the first page, and each response returns the token for the next one.
            case EmjRemoteConnectionType.Cloud:
               {
                  (jsonIssues, jsonNames) = await JiraApi.DoContinuationCollectionRequestAsync(
                     async (thisPageToken) =>
                     {
                        JObject request = new JObject()
                        {
                           { "jql", jql },
                           { "nextPageToken", string.IsNullOrEmpty(thisPageToken) ? null : thisPageToken },
                           { "maxResults", 100 }, // Current jira limit - max 100 issues per 1 request.
                           { "fields", new JArray(fields) },
                           { "expand",string.Join(", " , new[]{"renderedFields", "names", "editmeta", "transitions" }) }
                        };
                        using (var responseMessage = await m_httpApiResourceClient.PostAsync("search/jql", request.ToHttpContent()))
                        {
                           await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                           var resp = await responseMessage.Content.ReadAsJObjectAsync();
                           var names = resp["names"] as JObject;
                           var issues = resp["issues"] as JArray;
                           var nextPageToken = resp["nextPageToken"]?.Value<string>();
                           return Tuple.Create(Tuple.Create(issues, names), nextPageToken);
                        }
                     },
                     chunkCollectionSize,
                     mergeChunks,
                     maxIssueCount);
               }
               break;

            // On-premises uses offset paging on "search" with startAt and maxResults. Each page's
            // "total" is handed back so the helper knows how many items exist. Pages hold 10
            // issues and up to 10 run in parallel.
            case EmjRemoteConnectionType.OnPremises:
               {
                  (jsonIssues, jsonNames) = await JiraApi.DoPageCollectionRequestAsync(
                     async (start, count) =>
                     {
                        JObject request = new JObject()
                        {
                           { "jql", jql },
                           { "startAt", start },
                           { "maxResults", count },
                           { "fields", new JArray(fields) },
                           { "expand",
                              new JArray()
                                 {
                                    "renderedFields",
                                    "names",
                                    "editmeta",
                                    "transitions",
                                 }
                           }
                        };
                        using (var responseMessage = await m_httpApiResourceClient.PostAsync("search", request.ToHttpContent()))
                        {
                           await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                           var resp = await responseMessage.Content.ReadAsJObjectAsync();
                           var names = resp["names"] as JObject;
                           var issues = resp["issues"] as JArray;
                           var total = resp["total"].Value<int>();
                           return Tuple.Create(Tuple.Create(issues, names), total);
                        }
                     },
                     chunkCollectionSize,
                     mergeChunks,
                     itemStartIndex: startFromIssue,
                     maxItemCount: maxIssueCount,
                     maxCollectionSize: c_maxPageSizeForHeavyRequest,
                     maxParallelRequests: c_maxParallelRequests);
               }
               break;
         }

         // Both parts are taken from the merged result of whichever branch ran.
         return Tuple.Create(jsonIssues!, jsonNames!);
      }

      /// <summary>
      /// Fetches the raw field list without calling InitAsync. LoadAllFieldDescriptionsAsync
      /// initializes first and caches the result.
      /// </summary>
      private async Task<JArray> GetAllFieldDescriptionsAsync()
      {
         try
         {
            using (var responseMessage = await m_httpApiResourceClient.GetAsync("field"))
            {
               await responseMessage.EnsureJiraSuccessStatusCodeAsync();
               return await responseMessage.Content.ReadAsJArrayAsync();
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
      }

      /// <summary>
      /// Uses the filter's own column layout when it has one. A 404 means the filter has none, so
      /// the user's default columns are requested instead.
      /// </summary>
      private async Task<JArray?> GetFilterColumnsAsync(string filterId)
      {
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            var responseMessage = await m_httpApiResourceClient.GetAsync($"filter/{filterId}/columns");
            try
            {
               if (responseMessage.StatusCode == HttpStatusCode.NotFound)
               {
                  // The 404 response is disposed before the variable is reused. The finally block
                  // then disposes whichever response is current.
                  responseMessage.Dispose();
                  responseMessage = await m_httpApiResourceClient.GetAsync("user/columns");
               }
               await responseMessage.EnsureJiraSuccessStatusCodeAsync();
               return await responseMessage.Content.ReadAsJArrayAsync();
            }
            finally
            {
               responseMessage.Dispose();
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
      }

      /// <summary>
      /// The source is chosen by the first non-empty argument, in this order: issue (assignable
      /// users), project (assignable users), filter (assignees of its issues), group (members),
      /// otherwise all users. Endpoint sources are read 50 at a time until a page comes back short.
      /// For example, 120 users arrive as 50, 50 and 20, and the loop stops after the third
      /// request.
      /// </summary>
      private async Task<JArray?> GetUsersAsync(string issueId = "", string projectId = "", string filterId = "", string groupId = "", bool activeOnly = true)
      {
         JArray? jsonUsers = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            var startAt = 0;
            var pageSize = c_maxPageSize;
            var hasMoreIssues = true;
            var allUsers = new List<JObject>();
            while (hasMoreIssues)
            {
               if (startAt != 0)
               {
                  //Call GC collect for each page. It will allow to avoid possible memory problem.
                  //Collection data reading consumes too much memory and GC does not collect memory in time.
                  //The main idea is that GC collect will be called not so often to use it has not much influence on performance.
                  GC.Collect();
               }
               var endpoint = string.Empty;
               if (!string.IsNullOrEmpty(issueId))
               {
                  // The assignable-users search needs the issue key, so the issue is fetched with
                  // only that field on each page.
                  var issue = await GetIssueAsync(issueId, new List<string> { "key" });
                  if (issue != null)
                  {
                     var issueKey = issue.Key;
                     if (!string.IsNullOrEmpty(issueKey))
                     {
                        NameValueCollection uriParameters = new NameValueCollection
                                                            {
                                                               { "issuekey", issueKey },
                                                               { "startAt", startAt.ToString() },
                                                               { "maxResults", pageSize.ToString() }
                                                            };
                        endpoint = UriPath.AddQueryToPath("user/assignable/search", uriParameters);
                     }
                  }
               }
               else if (!string.IsNullOrEmpty(projectId))
               {
                  NameValueCollection uriParameters = new NameValueCollection
                                                      {
                                                         { "project", projectId },
                                                         { "startAt", startAt.ToString() },
                                                         { "maxResults", pageSize.ToString() }
                                                      };
                  endpoint = UriPath.AddQueryToPath("user/assignable/search", uriParameters);
               }
               else if (!string.IsNullOrEmpty(filterId))
               {
                  // Assignees are taken from up to 500 filter issues and deduplicated by
                  // accountId (Cloud) or key (Data Center, which has no accountId). No endpoint
                  // is set, so the loop runs once.
                  var (jsonIssues, jsonNames) = await SearchIssuesAsync(filterId, new[] { "assignee" }, c_maxItemCount);
                  var users = jsonIssues.Cast<JObject>()
                                        .Select(j => (j["fields"]["assignee"]) as JObject)
                                        .Where(j => j != null)
                                        .GroupBy(j => j!["accountId"] ?? j["key"], JToken.EqualityComparer)
                                        .Select(g => g.FirstOrDefault())
                                        .ToList();
                  allUsers.AddRange(users!);
               }
               else if (!string.IsNullOrEmpty(groupId))
               {
                  // Cloud identifies groups by groupId, on-premises by groupname. Both use the
                  // same "group/member" path.
                  switch (Resource.ConnectionType)
                  {
                     case EmjRemoteConnectionType.Cloud:
                        {
                           NameValueCollection uriParameters = new NameValueCollection
                                                               {
                                                                  { "groupId", groupId },
                                                                  { "startAt", startAt.ToString() },
                                                                  { "maxResults", pageSize.ToString() }
                                                               };
                           endpoint = UriPath.AddQueryToPath("group/member", uriParameters);
                        }
                        break;
                     case EmjRemoteConnectionType.OnPremises:
                        {
                           NameValueCollection uriParameters = new NameValueCollection
                                                               {
                                                                  { "groupname", groupId },
                                                                  { "startAt", startAt.ToString() },
                                                                  { "maxResults", pageSize.ToString() }
                                                               };
                           endpoint = UriPath.AddQueryToPath("group/member", uriParameters);
                        }
                        break;
                  }
               }
               else
               {
                  switch (Resource.ConnectionType)
                  {
                     case EmjRemoteConnectionType.Cloud:
                        {
                           NameValueCollection uriParameters = new NameValueCollection
                                                               {
                                                                  { "startAt", startAt.ToString() },
                                                                  { "maxResults", pageSize.ToString() }
                                                               };
                           endpoint = UriPath.AddQueryToPath("users/search", uriParameters);
                        }
                        break;
                     case EmjRemoteConnectionType.OnPremises:
                        {
                           // On-premises user search requires a username term, and "." is passed
                           // to list users.
                           NameValueCollection uriParameters = new NameValueCollection
                                                               {
                                                                  { "username", "." },
                                                                  { "startAt", startAt.ToString() },
                                                                  { "maxResults", pageSize.ToString() }
                                                               };
                           endpoint = UriPath.AddQueryToPath("user/search", uriParameters);
                        }
                        break;
                  }
               }
               // Paging continues only when an endpoint was requested and returned a full page.
               // The filter branch sets no endpoint, so the loop ends after one pass.
               hasMoreIssues = false;
               if (!string.IsNullOrEmpty(endpoint))
               {
                  using (var responseMessage = await m_httpApiResourceClient.GetAsync(endpoint))
                  {
                     await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                     JArray? pageUsers = null;
                     if (!string.IsNullOrEmpty(groupId))
                     {
                        // Group membership responses wrap users in a "values" object, while the
                        // other endpoints return a bare array.
                        pageUsers = (await responseMessage.Content.ReadAsJObjectAsync())["values"] as JArray;
                     }
                     else
                     {
                        pageUsers = await responseMessage.Content.ReadAsJArrayAsync();
                     }
                     if (pageUsers != null)
                     {
                        allUsers.AddRange(pageUsers.Cast<JObject>().Where(j => j != null));
                        hasMoreIssues = pageUsers.Count == pageSize;
                        startAt += pageSize;
                     }
                  }
               }
            }
            // With activeOnly set, a user is dropped only when "active" reads as false. Users
            // without a readable "active" flag are kept.
            var resultUsers = allUsers.Where(j => !activeOnly || !j["active"].TryToObject<bool>(out var active) || active);
            jsonUsers = new JArray(resultUsers.ToArray());
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jsonUsers!;
      }

      #endregion

      #region User Actions

      /// <summary>
      /// Requires a valid license, showing the paywall when it is not. Returns the new query as
      /// JSON, or null when the license is invalid or the import dialog is cancelled.
      /// </summary>
      public JObject? AddQuery()
      {
         RestSyncronizationContext.SetSynchronizationContext();

         JObject? newQueryObject = null;
         if (!GetLicenseValid(true))
         {
            return newQueryObject;
         }
         try
         {
            // Jira Import Window call
            var import = new JiraImportWindow(this, HostWND);
            if (import.ShowDialog() ?? false)
            {
               newQueryObject = JObject.FromObject(import.ViewModel.CurrentQuery);
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return newQueryObject;
      }

      /// <summary>
      /// A null query is returned unchanged. The dialog starts from the existing query. Since
      /// queryObject is cleared before the dialog opens, cancelling returns null rather than the
      /// original.
      /// </summary>
      public JObject? EditQuery(JObject queryObject)
      {
         RestSyncronizationContext.SetSynchronizationContext();

         if (queryObject is null)
         {
            return queryObject;
         }

         if (!GetLicenseValid(true))
         {
            return null;
         }

         try
         {
            var currentQuery = queryObject.ToObject<JiraQuery>();
            // Cleared so that only a confirmed dialog produces a non-null result.
            queryObject = null;

            // Jira Import Window call
            var import = new JiraImportWindow(this, currentQuery, HostWND);
            if (import.ShowDialog() ?? false)
            {
               currentQuery = import.ViewModel.CurrentQuery;
               queryObject = JObject.FromObject(currentQuery);
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return queryObject;
      }

      /// <summary>
      /// Sends a topic's changes back to Jira. The original issue is fetched with transitions for
      /// just the changed fields, then a field update (PUT) and a status transition (POST) are each
      /// built against that same original and sent only when non-empty. The result is true if
      /// either request was sent.
      /// </summary>
      public async Task<JToken?> EditItemAsync(JObject itemObject, JObject queryObject, CancellationToken cancellationToken)
      {
         RestSyncronizationContext.SetSynchronizationContext();

         bool result = false;
         try
         {
            if (itemObject is null)
            {
               return new JValue(result);
            }

            // Unlike AddQuery, this path shows no paywall and throws when the license is invalid.
            if (!GetLicenseValid())
            {
               throw new InvalidOperationException(Elnerex.Wildcat.RestClient.Properties.Resources.ErrorJiraInvalidLicense);
            }

            if (!await InitAsync())
            {
               return new JValue(result);
            }

            var issueChanges = JiraIssueFieldMapping.TranslateTopic(itemObject);
            var newIssue = issueChanges.Issue;
            var originalIssue = await GetIssueAsync(newIssue.Id, issueChanges.FieldIds, true);
            var requestObject = JiraIssue.BuildUpdateIssueJson(originalIssue, newIssue, this.Resource.ConnectionType);
            if (requestObject.HasValues)
            {
               using (var responseMessage = await this.m_httpApiResourceClient!.PutAsync("issue/" + newIssue.Id, requestObject.ToHttpContent()))
               {
                  await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                  result = true;
               }
            }
            requestObject = JiraIssue.BuildTransitionIssueJson(originalIssue, newIssue, this.Resource.ConnectionType);
            if (requestObject.HasValues)
            {
               using (var responseMessage = await this.m_httpApiResourceClient!.PostAsync("issue/" + newIssue.Id + "/transitions", requestObject.ToHttpContent()))
               {
                  await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                  result = true;
               }
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return new JValue(result);
      }

      /// <summary>
      /// Downloads an icon to tempPath. Icons on the API host use the authenticated client, other
      /// hosts use the generic one. Failures return the exception message as a JValue instead of
      /// throwing, and success returns true.
      /// </summary>
      public async Task<JToken?> DownloadIconAsync(string iconUrl, string tempPath, CancellationToken cancellationToken)
      {
         try
         {
            if (!await this.InitAsync())
            {
               return new JValue(false);
            }

            var checkWithClient = false;
            var iconUri = new Uri(iconUrl);
            // Compares only the host part, case-insensitively, against the API client's base
            // address.
            checkWithClient = Uri.Compare(this.m_httpApiResourceClient!.BaseAddress!, iconUri, UriComponents.Host, UriFormat.SafeUnescaped, StringComparison.OrdinalIgnoreCase) == 0;
            if (!checkWithClient)
            {
               var match = c_attachmentPathId.Match(iconUri.AbsolutePath);
               if (match.Success)
               {
                  // workaround for Jira - attachment URLS are broken (do not contain full path, but actual URL looks like /rest/api/attachment/thumbnail/10001)
                  checkWithClient = true;
                  var parameters = new NameValueCollection
                  {
                     { "redirect", c_feedbackValueFalse }, //Urls for Jira DataCenter can redirect to Cloud without this parameter.
                  };
                  // For example, an icon at "/rest/api/2/attachment/content/10001" on another host
                  // becomes a request for thumbnail 10001 relative to the API base, with redirect
                  // set to false, which also switches to the authenticated client.
                  iconUrl = UriPath.AddQueryToPath("attachment/thumbnail/" + match.Groups[1].Value, parameters);
               }
            }

            var httpClient = checkWithClient ? this.m_httpApiResourceClient! : this.m_httpGenericClient!;
            // URLs mentioning "avatar" or ".svg" are flagged for SVG conversion by the downloader.
            var convertIconToSVG = iconUrl.IndexOf("avatar", StringComparison.OrdinalIgnoreCase) != -1 || iconUrl.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) != -1;
            await GenericFileDownloader.DownloadFileAsync(httpClient, iconUrl, tempPath, convertIconToSVG);
         }
         catch (Exception e)
         {
            return new JValue(e.Message);
         }

         return new JValue(true);
      }

      /// <summary>
      /// Rebuilds a saved query's topic tree. It collects the needed fields, loads up to 500 filter
      /// issues, and emits id, name, issue count and subtopics, either groups of topics or the
      /// topics directly.
      /// </summary>
      public async Task<JToken?> RefreshQueryAsync(JObject queryObject, CancellationToken cancellationToken)
      {
         JObject? queryObjectNew = null;
         try
         {
            if (!GetLicenseValid())
            {
               throw new InvalidOperationException(Elnerex.Wildcat.RestClient.Properties.Resources.ErrorJiraInvalidLicense);
            }

            if (!await this.InitAsync())
            {
               return null;
            }
            var query = queryObject.ToObject<JiraQuery>();
            var fieldIds = query.Mappings.Select(m => m.FieldId).ToList();
            var fieldDescriptions = await this.LoadAllFieldDescriptionsAsync();
            var groupById = query.Options.GroupByFieldId;
            var groupByName = string.Empty;
            var hasGroupBy = !string.IsNullOrEmpty(groupById);
            if (hasGroupBy)
            {
               // The group-by field must exist among the site's fields. An unknown id turns
               // grouping off instead of producing empty groups.
               groupByName = fieldDescriptions.FirstOrDefault(f => f.Id == groupById)?.Name ?? string.Empty;
               hasGroupBy = !string.IsNullOrEmpty(groupByName);
               if (hasGroupBy && !fieldIds.Contains(query.Options.GroupByFieldId))
               {
                  fieldIds.Add(query.Options.GroupByFieldId);
               }
            }
            // Tree layouts need each issue's parent and its Epic Link value to place children
            // under their parent.
            if (query.Options.ListStyle != JiraQueryListStyle.Flat)
            {
               if (!fieldIds.Contains("parent"))
               {
                  fieldIds.Add("parent");
               }
               // The Epic Link field is found by its display name, since its id differs between
               // sites.
               var epicLinkField = fieldDescriptions.FirstOrDefault(f => f.Name == "Epic Link");
               if (epicLinkField != null)
               {
                  if (!fieldIds.Contains(epicLinkField.Id))
                  {
                     fieldIds.Add(epicLinkField.Id);
                  }
               }
            }
            if (query.Options.LinkedIssueStyle != JiraQueryLinkStyle.None)
            {
               fieldIds.Add("issuelinks");
            }

            var issues = await this.LoadIssuesAsync(query.Filter.FilterId, fieldIds, c_maxItemCount);

            queryObjectNew = new JObject
            {
               { "id", query.Id },
               { "name", query.Name },
            };
            JiraTopicFieldMapping.AddIssueCount(queryObjectNew, query.Options.IssuesCount, issues.Count);

            if (hasGroupBy)
            {
               var groups = new JArray();
               foreach (var pair in this.GroupIssues(groupById, issues))
               {
                  var group = new JObject
                  {
                     { "id", groupById },
                     { "name", groupByName },
                     { "group", pair.Item1 },
                     { "subtopics", TranslateIssues(pair.Item2, query.Mappings, fieldDescriptions, query.Options.ListStyle, query.Options.LinkedIssueStyle) },
                  };
                  JiraTopicFieldMapping.AddIssueCount(group, query.Options.IssuesCount, pair.Item2.Count);
                  groups.Add(group);
               }
               queryObjectNew["subtopics"] = groups;
            }
            else
            {
               queryObjectNew["subtopics"] = TranslateIssues(issues, query.Mappings, fieldDescriptions, query.Options.ListStyle, query.Options.LinkedIssueStyle);
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return queryObjectNew;
      }

      /// <summary>
      /// Refreshes a single issue with the query's mappings and link style. Group-by does not apply
      /// here, and the result is one topic, not a list.
      /// </summary>
      public async Task<JToken?> RefreshItemAsync(string itemId, JObject queryObject, CancellationToken cancellationToken)
      {
         JToken? topicNew = null;
         try
         {
            if (!GetLicenseValid())
            {
               throw new InvalidOperationException(Elnerex.Wildcat.RestClient.Properties.Resources.ErrorJiraInvalidLicense);
            }

            if (!await this.InitAsync())
            {
               return null;
            }
            var query = queryObject.ToObject<JiraQuery>();
            var fieldIds = query.Mappings.Select(m => m.FieldId).ToList();
            if (query.Options.ListStyle != JiraQueryListStyle.Flat)
            {
               fieldIds.Add("parent");
            }
            if (query.Options.LinkedIssueStyle != JiraQueryLinkStyle.None)
            {
               fieldIds.Add("issuelinks");
            }

            var issue = await this.GetIssueAsync(itemId, fieldIds);
            var fieldDescriptions = await this.LoadAllFieldDescriptionsAsync();
            topicNew = TranslateIssue(issue, query.Mappings, fieldDescriptions, query.Options.LinkedIssueStyle);
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return topicNew;
      }

      /// <summary>
      /// Returns resources as id, name and email objects, inactive users included. An invalid
      /// license, a failed init or an empty query object returns null without throwing.
      /// </summary>
      public async Task<JToken?> GetUsersAsync(JObject queryObject, CancellationToken cancellationToken)
      {
         JArray? jsonUsers = null;
         try
         {
            if (!GetLicenseValid())
            {
               return jsonUsers;
            }

            if (!await InitAsync())
            {
               return jsonUsers;
            }
            var query = queryObject != null && queryObject.Children().Any() ? queryObject.ToObject<JiraQuery>() : null;
            queryObject = null;
            if (query == null)
            {
               return jsonUsers;
            }
            var filterId = string.Empty;
            var groupId = string.Empty;
            // None gives an empty list, IssuesOnly gives the filter's assignees, Group gives that
            // group's members, and All lists every user.
            switch (query.Options.Resources)
            {
               case JiraQueryResources.None:
                  return new JArray();
               case JiraQueryResources.IssuesOnly:
                  filterId = query.Filter.FilterId;
                  break;
               case JiraQueryResources.Group:
                  groupId = query.Options.ResourceGroupId;
                  break;
               case JiraQueryResources.All:
                  break;
            }

            var users = await LoadUsersAsync(groupId: groupId, filterId: filterId, activeOnly: false);
            if (users != null)
            {
               var sources = users.Select(u => new JObject { { "id", u.Id }, { "name", u.Name }, { "email", u.Email } });
               jsonUsers = new JArray(sources.ToArray());
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jsonUsers;
      }

      #endregion

      #region Jira REST API: Get Resources
      /// <summary>
      /// Lists groups for the resource picker. Cloud pages "group/bulk" 50 at a time up to 500 and
      /// sorts by name in alphanumeric order. On-premises makes one "groups/picker" call capped at
      /// 1000 and uses the group name as the id.
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadGroupsAsync()
      {
         IEnumerable<JiraItem>? result = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            var allGroups = new List<JiraItem>();
            switch (this.Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  {
                     var jsonGroups = await JiraApi.DoPageRequestAsync<JObject>(async (start, count) =>
                     {
                        NameValueCollection uriParameters = new NameValueCollection
                        {
                           { "startAt", start.ToString() },
                           { "maxResults", count.ToString() },
                        };
                        using (var responseMessage = await this.m_httpApiResourceClient!.GetAsync(UriPath.AddQueryToPath("group/bulk", uriParameters)))
                        {
                           await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                           var response = await responseMessage.Content.ReadAsJObjectAsync();
                           var values = response["values"] as JArray;
                           var total = response["total"].Value<int>();
                           return Tuple.Create(values?.Where(j => j is JObject)?.Cast<JObject>() ?? Enumerable.Empty<JObject>(), total);
                        }
                     }, 0, c_maxItemCount, c_maxPageSize, c_maxParallelRequests);
                     allGroups.AddRange(jsonGroups.ToList().Select(j => new JiraItem { Id = j["groupId"]?.ToString() ?? string.Empty, Name = j["name"]?.ToString() ?? string.Empty }).OrderBy(i => i.Name, new AlphanumComparator<string>()));
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  {
                     NameValueCollection uriParameters = new NameValueCollection
                                                         {
                                                            { "query", string.Empty },
                                                            { "maxResults", 1000.ToString() },
                                                         };
                     using (var responseMessage = await this.m_httpApiResourceClient!.GetAsync(UriPath.AddQueryToPath("groups/picker", uriParameters)))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var jsonGroups = (await responseMessage.Content.ReadAsJObjectAsync())["groups"] as JArray;
                        allGroups.AddRange(jsonGroups?.Select(j => new JiraItem { Id = j["name"]?.ToString() ?? string.Empty, Name = j["name"]?.ToString() ?? string.Empty }) ?? Enumerable.Empty<JiraItem>());
                     }
                  }
                  break;
            }
            result = allGroups!.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return result;
      }

      internal async Task<IEnumerable<JiraItem>?> LoadTeamsAsync()
      {
         IEnumerable<JiraItem>? jiraTeams = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraTeams;
      }

      /// <summary>
      /// Cloud reads the "values" of a single "project/search" response, while on-premises reads
      /// the plain array from "project".
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadProjectsAsync()
      {
         IEnumerable<JiraItem>? jiraProjects = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            switch (this.Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  {
                     using (var responseMessage = await m_httpApiResourceClient.GetAsync("project/search"))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var response = await responseMessage.Content.ReadAsJObjectAsync();
                        var jsonProjects = response["values"] as JArray;
                        jiraProjects = jsonProjects?.ToObject<List<JiraItem>>();
                     }
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  {
                     using (var responseMessage = await m_httpApiResourceClient.GetAsync("project"))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var jsonProjects = await responseMessage.Content.ReadAsJArrayAsync();
                        jiraProjects = jsonProjects?.ToObject<List<JiraItem>>();
                     }
                  }
                  break;
            }
            jiraProjects = jiraProjects?.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraProjects;
      }

      /// <summary>
      /// Cloud searches shared filters by project id. On-premises throws NotImplementedException,
      /// which is logged and rethrown to the caller.
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadProjectFiltersAsync(string projectId)
      {
         IEnumerable<JiraItem>? jiraFilters = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            switch (this.Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  {
                     NameValueCollection parameters = new NameValueCollection()
                                                      {
                                                         { "projectId", projectId },
                                                      };
                     using (var responseMessage = await m_httpApiResourceClient.GetAsync(UriPath.AddQueryToPath("filter/search", parameters)))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var filterValues = (await responseMessage.Content.ReadAsJObjectAsync())["values"] as JArray;
                        jiraFilters = filterValues?.ToObject<List<JiraItem>>();
                     }
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  throw new NotImplementedException("Jira DataCenter does not implement Project Shared Filters.");
            }
            jiraFilters = jiraFilters?.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraFilters;
      }

      /// <summary>
      /// Cloud searches filters by owner account id. On-premises throws, as in
      /// LoadProjectFiltersAsync.
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadOwnedFiltersAsync(string? ownerId)
      {
         IEnumerable<JiraItem>? jiraFilters = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            switch (this.Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  {
                     NameValueCollection parameters = new NameValueCollection()
                                                      {
                                                         { "accountId", ownerId },
                                                      };
                     using (var responseMessage = await m_httpApiResourceClient.GetAsync(UriPath.AddQueryToPath("filter/search", parameters)))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var filterValues = (await responseMessage.Content.ReadAsJObjectAsync())["values"] as JArray;
                        jiraFilters = filterValues?.ToObject<List<JiraItem>>();
                     }
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  throw new NotImplementedException("Jira DataCenter does not implement User Owned Filters.");
            }
            jiraFilters = jiraFilters?.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraFilters;
      }

      /// <summary>
      /// Reads the signed-in user's own filters from "filter/my". This is Cloud only.
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadOwnedByMeFiltersAsync()
      {
         IEnumerable<JiraItem>? jiraFilters = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            switch (this.Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  {
                     using (var responseMessage = await m_httpApiResourceClient.GetAsync("filter/my"))
                     {
                        await responseMessage.EnsureJiraSuccessStatusCodeAsync();
                        var jsonFilters = await responseMessage.Content.ReadAsJArrayAsync();
                        jiraFilters = jsonFilters?.ToObject<List<JiraItem>>();
                     }
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  throw new NotImplementedException("Jira DataCenter does not implement User Owned Filters.");
            }
            jiraFilters = jiraFilters?.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraFilters;
      }

      /// <summary>
      /// The favourite-filters endpoint is used unchanged for both connection types.
      /// </summary>
      internal async Task<IEnumerable<JiraItem>?> LoadStarredFiltersAsync()
      {
         IEnumerable<JiraItem>? jiraFilters = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            using (var responseMessage = await m_httpApiResourceClient.GetAsync("filter/favourite"))
            {
               await responseMessage.EnsureJiraSuccessStatusCodeAsync();
               var jsonFilters = await responseMessage.Content.ReadAsJArrayAsync();
               jiraFilters = jsonFilters?.ToObject<List<JiraItem>>();
            }
            jiraFilters = jiraFilters?.CleanExtra();
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraFilters;
      }

      /// <summary>
      /// Load issue list for filter.
      /// </summary>
      /// <param name="filterId"></param>
      /// <param name="maxIssueCount">Max issue count.</param>
      /// <returns></returns>
      internal async Task<List<JiraIssue>?> LoadIssuesAsync(string filterId, IEnumerable<string>? fieldIds = null, int maxIssueCount = c_maxItemCount, int startFromIssue = 0)
      {
         // SearchIssuesAsync does not call InitAsync, so callers must have initialized the client
         // first, as RefreshQueryAsync does. Each issue is deserialized with the merged names map
         // so its fields carry display names.
         List<JiraIssue>? jiraIssues = null;
         try
         {
            var (jsonIssues, jsonNames) = (await SearchIssuesAsync(filterId, fieldIds, maxIssueCount, startFromIssue))!;
            if (jsonIssues != null)
            {
               jiraIssues = jsonIssues.Select(i => JiraIssueUtilities.Deserialize(i, jsonNames)).ToList();
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraIssues;
      }

      /// <summary>
      /// Load complete list of all fields for a ticket
      /// </summary>
      /// <returns></returns>
      internal async Task<IEnumerable<JiraFieldDescription>?> LoadAllFieldDescriptionsAsync()
      {
         // Served from the cache when present. Otherwise it is fetched once and stored until
         // Cache.Clean runs on the next settings change, site change or token refresh. A failed
         // init returns null.
         var fields = Cache.FieldDescriptions;
         if (fields == null)
         {
            try
            {
               if (!await InitAsync())
               {
                  return fields;
               }
               var jsonFields = await GetAllFieldDescriptionsAsync();
               if (jsonFields != null)
               {
                  fields = jsonFields.ToObject<List<JiraFieldDescription>>()?.CleanExtra();
                  Cache.FieldDescriptions = fields;
               }
            }
            catch (Exception e)
            {
               LogError(e);
               throw;
            }
         }
         return fields;
      }

      internal async Task<JiraIssue?> GetIssueAsync(string issueId, IEnumerable<string>? fieldIds = null, bool expandTransitions = false)
      {
         JiraIssue? jiraIssue = null;
         try
         {
            if (!await InitAsync())
            {
               return null;
            }
            // Repeated keys are joined by the comma-separated style below, for example
            // expand=renderedFields,names,editmeta, with transitions added when requested. Fields
            // are joined the same way.
            NameValueCollection uriParameters = new NameValueCollection
                                                {
                                                   { "expand", "renderedFields" },
                                                   { "expand", "names" },
                                                   { "expand", "editmeta" }
                                                };
            if (expandTransitions)
            {
               uriParameters.Add("expand", "transitions");
            }
            var fields = fieldIds == null ? new List<string> { "*navigable" } : AddBuiltInFields(fieldIds);
            fields.ForEach(f => uriParameters.Add("fields", f));
            var path = UriPath.AddQueryToPath("issue/" + issueId, uriParameters, UriPath.MultipleValuesStyle.CommaSeparated);
            using (var responseMessage = await m_httpApiResourceClient.GetAsync(path))
            {
               await responseMessage.EnsureJiraSuccessStatusCodeAsync();
               var jsonResult = await responseMessage.Content.ReadAsJObjectAsync();
               var jsonNames = jsonResult["names"] as JObject;
               jiraIssue = JiraIssueUtilities.Deserialize(jsonResult, jsonNames);
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return jiraIssue;
      }

      internal async Task<IEnumerable<JiraItem>?> LoadFilterColumnsAsync(string filterId)
      {
         // Maps each column's "value" to Id and its "label" to Name.
         IEnumerable<JiraItem>? filterColumns = null;
         try
         {
            if (!await InitAsync())
            {
               return filterColumns;
            }
            var jsonFilterColumns = await GetFilterColumnsAsync(filterId);
            if (jsonFilterColumns != null)
            {
               filterColumns = jsonFilterColumns.Select(j => new JiraItem { Id = j["value"]?.ToString() ?? string.Empty, Name = j["label"]?.ToString() ?? string.Empty }).CleanExtra();
            }
         }
         catch (Exception e)
         {
            LogError(e);
            throw;
         }
         return filterColumns;
      }

      /// <summary>
      /// Wraps GetUsersAsync and turns each JSON user into a JiraAccount. A null result from a
      /// failed init stays null.
      /// </summary>
      internal async Task<IEnumerable<JiraAccount>?> LoadUsersAsync(string issueId = "", string projectId = "", string filterId = "", string groupId = "", bool activeOnly = true)
      {
         IEnumerable<JiraAccount>? jiraUsers = null;
         var jsonUsers = await GetUsersAsync(issueId, projectId, filterId, groupId, activeOnly);
         if (jsonUsers != null)
         {
            jiraUsers = jsonUsers.Cast<JObject>().Select(j => JiraAccountUtilities.Deserialize(j)).CleanExtra();
         }
         return jiraUsers;
      }

      #endregion

      #region Transformation Methods

      /// <summary>
      /// Cancellations are expected when callers abort, so only other exceptions are written to the
      /// log.
      /// </summary>
      private void LogError(Exception e, [CallerMemberName] string? context = null)
      {
         if (e is not OperationCanceledException)
         {
            ClientLogManager.LogWriter.LogException(e, LogLevel.Error);
         }
      }

      /// <summary>
      /// Maps the issue's fields to a topic, then adds one link entry per linked issue in the
      /// chosen link style.
      /// </summary>
      private JObject TranslateIssue(JiraIssue issue, IEnumerable<JiraQueryFieldMapping> fieldMappings, IEnumerable<JiraFieldDescription> fieldDescriptions, JiraQueryLinkStyle linkedIssueStyle)
      {
         var topic = JiraTopicFieldMapping.TranslateIssue(issue, fieldMappings, fieldDescriptions, this.BaseUrl);
         foreach (var link in issue.LinkedIssues)
         {
            JiraTopicFieldMapping.AddIssueLink(topic, linkedIssueStyle, link, this.BaseUrl);
         }
         return topic;
      }

      /// <summary>
      /// Flat mode maps issues in order. Hierarchical mode builds a tree in which an issue's
      /// children are those whose parent key, or whose Epic Link's first value, equals its key. For
      /// example, with A, B (parent A) and C (epic A), the result is A with subtopics B and C. Only
      /// roots appear at the top level.
      /// </summary>
      private JArray TranslateIssues(List<JiraIssue> issues, IEnumerable<JiraQueryFieldMapping> fieldMappings, IEnumerable<JiraFieldDescription> fieldDescriptions, JiraQueryListStyle listStyle, JiraQueryLinkStyle linkedIssueStyle)
      {
         var topics = new JArray();
         switch (listStyle)
         {
            case JiraQueryListStyle.Flat:
               {
                  var jsons = issues.Select(i => TranslateIssue(i, fieldMappings, fieldDescriptions, linkedIssueStyle));
                  topics = new JArray(jsons.ToArray());
               }
               break;
            case JiraQueryListStyle.Hierarchical:
               {
                  var epicLinkFieldId = fieldDescriptions.FirstOrDefault(f => f.Name == "Epic Link")?.Id ?? string.Empty;
                  var hierarchy = new Dictionary<string, List<string>>();
                  // subIssueList[i] holds the children of issues[i]. Both lists share the same
                  // index order, which the loop below relies on.
                  var subIssueList = issues.Select(i => issues.Where(su => su.Parent?.Key == i.Key || su.Fields.TryGetValue(epicLinkFieldId, out var epicLinkField) && epicLinkField.GetTextValues().FirstOrDefault() == i.Key).ToList()).ToList();
                  for (int idx = 0; idx < issues.Count; ++idx)
                  {
                     hierarchy.Add(issues[idx].Key, subIssueList.ElementAt(idx).Select(i => i.Key).ToList());
                  }
                  // When an issue is listed as a child of several issues, it stays only under the
                  // first such entry, so each issue appears once in the tree.
                  issues.Select(i => i.Key).ForEach(k => hierarchy.Where(kvp => kvp.Value.Contains(k)).Skip(1).ForEach(kvp => kvp.Value.Remove(k)));
                  Func<JiraIssue?, JiraNode<JiraIssue>>? buildTreeNode = null;
                  buildTreeNode = issue =>
                  {
                     var issueKey = issue?.Key ?? string.Empty;
                     // A null issue stands for the root, whose children are all keys that appear
                     // in no child list.
                     var subKeys = !string.IsNullOrEmpty(issueKey) ? hierarchy[issueKey] : hierarchy.Where(kvp => !hierarchy.Any(s => s.Value.Contains(kvp.Key))).Select(kvp => kvp.Key).ToList();
                     var node = new JiraNode<JiraIssue>
                     {
                        Value = issue,
                        SubNodes = subKeys
                           .Select(subKey => issues.FirstOrDefault(i => i.Key == subKey))
                           .Where(i => i != null)
                           .Select(i => buildTreeNode(i))
                           .ToList()
                     };
                     hierarchy.Remove(issueKey);
                     return node;
                  };
                  Func<JiraNode<JiraIssue>, JObject>? translateTreeNode = null;
                  translateTreeNode = n =>
                  {
                     // Only a node without an issue is translated to an empty object. Subtopics
                     // are added only when a node has children.
                     var json = n.Value is null ? new JObject() : TranslateIssue(n.Value, fieldMappings, fieldDescriptions, linkedIssueStyle);
                     if (n.SubNodes.Any())
                     {
                        json["subtopics"] = new JArray(n.SubNodes.Select(sn => translateTreeNode(sn)).ToArray());
                     }
                     return json;
                  };
                  var jsons = buildTreeNode(null).SubNodes.Select(n => translateTreeNode(n));
                  topics = new JArray(jsons.ToArray());
               }
               break;
         }
         return topics;
      }

      /// <summary>
      /// Collects every non-blank group value, sorts them in default string order, and puts each
      /// issue in every group whose value it carries. Issues that carry no value go into a leading
      /// "none" group. For example, issue 1 with [x, y] and issue 2 with [] gives None:[2], x:[1],
      /// y:[1].
      /// </summary>
      private IEnumerable<Tuple<string, List<JiraIssue>>> GroupIssues(string groupBy, List<JiraIssue> issues)
      {
         var possibleValues = new HashSet<string>();
         foreach (var issue in issues)
         {
            issue.GetFieldGroupValues(groupBy).Where(v => !string.IsNullOrEmpty(v.Trim())).ForEach(v => possibleValues.Add(v));
         }
         var remainingIssues = new List<JiraIssue>(issues);
         var sortedValues = new List<string>(possibleValues);
         sortedValues.Sort();
         var groupedIssues = new List<Tuple<string, List<JiraIssue>>>();
         groupedIssues.AddRange(sortedValues.Select(v => Tuple.Create(v, new List<JiraIssue>())));
         foreach (var value in sortedValues)
         {
            foreach (var issue in issues)
            {
               if (issue.GetFieldGroupValues(groupBy).Contains(value))
               {
                  groupedIssues.First(r => r.Item1 == value).Item2.Add(issue);
                  remainingIssues.Remove(issue);
               }
            }
         }
         if (remainingIssues.Count > 0)
         {
            groupedIssues.Insert(0, Tuple.Create(Elnerex.Wildcat.RestClient.Properties.Resources.JiraNoneGroupName, remainingIssues));
         }
         return groupedIssues;
      }

      #endregion

      #region Token Exchange

      /// <summary>
      /// Uses the refresh token to get new tokens. Without a refresh token it does nothing. The
      /// field cache is cleared and the user read postponed before the request, because the new
      /// tokens may belong to another account.
      /// </summary>
      private async Task ExchangeTokenAsync()
      {
         if (this.Tokens.HasRefreshToken)
         {
            Cache.Clean();
            this.m_readUserDataPostponed = true;
            Func<HttpResponseMessage, Task> tokenWorker = async (c) =>
            {
               // A 400, 401 or 403 means the refresh token was refused, so tokens are emptied and
               // InitAsync falls through to the login dialog. Other failures throw.
               if (c.StatusCode == HttpStatusCode.Unauthorized || c.StatusCode == HttpStatusCode.Forbidden || c.StatusCode == HttpStatusCode.BadRequest)
               {
                  this.Tokens = JiraTokens.Empty;
               }
               else
               {
                  await c.EnsureJiraSuccessStatusCodeAsync();
                  var jsonTokens = await c.Content.ReadAsJObjectAsync();
                  this.Tokens = JiraTokens.CreateTokensFromAuthResponce(jsonTokens);
                  // The API client is rebuilt so its bearer header carries the new access token.
                  this.BuildApiClients();
               }
            };
            switch (Resource.ConnectionType)
            {
               case EmjRemoteConnectionType.Cloud:
                  // Cloud expects a JSON body at the auth client's "token" path.
                  var jsonData = new JObject
                  {
                     { "client_id", ClientId },
                     { "client_secret", ClientSecret },
                     { "refresh_token", this.Tokens.RefreshToken },
                     { "grant_type", "refresh_token" },
                     { "redirect_uri", RedirectUri }
                  };
                  using (var tokenResponse = await this.m_httpAuthOAuthClient!.PostAsync("token", jsonData.ToHttpContent()))
                  {
                     await tokenWorker(tokenResponse);
                  }
                  break;
               case EmjRemoteConnectionType.OnPremises:
                  // On-premises expects the same fields form-encoded.
                  var dataPairs = new List<KeyValuePair<string?, string?>>
                  {
                     new KeyValuePair<string?, string?>("client_id", ClientId),
                     new KeyValuePair<string?, string?>("client_secret", ClientSecret),
                     new KeyValuePair<string?, string?>("refresh_token", Tokens.RefreshToken),
                     new KeyValuePair<string?, string?>("grant_type", "refresh_token"),
                     new KeyValuePair<string?, string?>("redirect_uri", RedirectUri)
                  };
                  using (var tokenResponse = await this.m_httpAuthOAuthClient!.PostAsync("token", new FormUrlEncodedContent(dataPairs)))
                  {
                     await tokenWorker(tokenResponse);
                  }
                  break;
            }
         }
      }
      #endregion
   }
}
