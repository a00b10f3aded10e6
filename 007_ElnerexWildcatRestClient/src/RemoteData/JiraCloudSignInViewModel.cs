/*
 * Drives the Cloud sign-in dialog. StartSignIn makes a random state code and opens the
 * authorization page, and ProcessNavigation watches each navigation for the redirect, which either
 * shows its error or starts ExchangeCodeAsync. The exchange trades the code for tokens, lists the
 * sites those tokens reach, leaves out sites the host already has clients for, then finishes at
 * once with a single site or shows the list. FinishAsync passes the chosen site and the tokens to
 * FinishSignInAsync and closes the dialog with true. Initialize must run before StartSignIn,
 * because the navigation reads m_client and DialogService.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.Commands;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// View model of the Cloud sign-in dialog: the authorization page in the web view, then the
    /// code exchange, the sites the account can reach and, when there are several, the user's
    /// choice of site.
    /// </summary>
    public class JiraCloudSignInViewModel : JiraBaseWindowViewModel
    {
        /// <summary>
        /// Supplies ClientId, ClientSecret, Scopes and Host to the sign-in. It is set only by
        /// Initialize, so every step after that depends on it.
        /// </summary>
        private JiraDataClient m_client;
        private JiraDataCenterSignInModel.ViewState m_dialogState;
        /// <summary>
        /// The state code sent with the authorization request, which TryReadRedirect checks the
        /// redirect against. Each StartSignIn replaces it.
        /// </summary>
        private string m_stateCode = string.Empty;
        private string m_errorMessage = string.Empty;
        /// <summary>
        /// The tokens from the code exchange, kept for FinishAsync. They stay Empty until an
        /// exchange succeeds.
        /// </summary>
        private JiraTokens m_tokens = JiraTokens.Empty;
        private IEnumerable<JiraResource> m_resources = Enumerable.Empty<JiraResource>();

        public JiraCloudSignInViewModel()
        {
            // The command can run only with a JiraResource parameter, and that site goes straight
            // to FinishAsync.
            SelectResourceCommand = new RelayCommand(p => FinishAsync(p as JiraResource), p => p is JiraResource);
        }

        public IJiraCloudSignInDialogService DialogService { get; private set; }

        public JiraDataCenterSignInModel.FinishSignInDelegate FinishSignInAsync { get; set; }

        /// <summary>
        /// WebView while signing in, ConnectionParams while the user picks a site, Error.
        /// </summary>
        public JiraDataCenterSignInModel.ViewState DialogState
        {
            get => m_dialogState;
            private set { m_dialogState = value; NotifyPropertyChanged(); }
        }

        /// <summary>
        /// All three flags are false while IsBusy is true, so no pane counts as active while a
        /// guarded task runs.
        /// </summary>
        public bool IsWebViewState => !IsBusy && DialogState == JiraDataCenterSignInModel.ViewState.WebView;
        public bool IsResourcesState => !IsBusy && DialogState == JiraDataCenterSignInModel.ViewState.ConnectionParams;
        public bool IsErrorState => !IsBusy && DialogState == JiraDataCenterSignInModel.ViewState.Error;

        public string ErrorMessage
        {
            get => m_errorMessage;
            private set { m_errorMessage = value; NotifyPropertyChanged(); }
        }

        /// <summary>
        /// The sites to choose from.
        /// </summary>
        public IEnumerable<JiraResource> Resources
        {
            get => m_resources;
            private set { m_resources = value; NotifyPropertyChanged(); }
        }

        public ICommand SelectResourceCommand { get; }

        public void Initialize(JiraDataClient client, IJiraCloudSignInDialogService dialogService)
        {
            m_client = client;
            DialogService = dialogService;
            DialogState = JiraDataCenterSignInModel.ViewState.WebView;
        }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);
            // The three flags are computed from IsBusy and DialogState, so they are raised again
            // whenever either one changes. Otherwise bindings would keep the old pane.
            if (propertyName == nameof(IsBusy) || propertyName == nameof(DialogState))
            {
                NotifyPropertyChanged(nameof(IsWebViewState), nameof(IsResourcesState), nameof(IsErrorState));
            }
        }

        /// <summary>
        /// Opens the authorization page with a new state code.
        /// </summary>
        public void StartSignIn()
        {
            // Four random bytes are read as an int, and the mask clears the sign bit so the code
            // is never negative. For example, all bytes 0xFF give -1, and -1 & int.MaxValue gives
            // 2147483647.
            var bytes = new byte[4];
            using (var random = System.Security.Cryptography.RandomNumberGenerator.Create())
            {
                random.GetBytes(bytes);
            }
            m_stateCode = (BitConverter.ToInt32(bytes, 0) & int.MaxValue).ToString();
            DialogState = JiraDataCenterSignInModel.ViewState.WebView;
            // "/authorize" begins with a slash, so it replaces the whole path of the OAuth base.
            // The audience is the host of the Cloud API base, and prompt=consent is added. When
            // DialogService is null, nothing is navigated.
            DialogService?.WebView.Navigate(JiraSignInUtilities.BuildAuthorizeUri(
                new Uri(new Uri(JiraDataClient.JiraCloudOAuthBaseUri), "/authorize").AbsoluteUri,
                m_client.ClientId, m_client.Scopes, m_stateCode,
                new NameValueCollection { { "audience", new Uri(JiraDataClient.JiraCloudApiBaseUri).Host }, { "prompt", "consent" } }));
        }

        /// <summary>
        /// Called for each navigation of the web view; true when it was the redirect, which is
        /// then handled here instead of being loaded.
        /// </summary>
        public bool ProcessNavigation(Uri uri)
        {
            // When TryReadRedirect does not take the uri as the redirect, false lets the web view
            // load it as usual.
            if (!JiraSignInUtilities.TryReadRedirect(uri, m_stateCode, out var code, out var error))
            {
                return false;
            }
            if (code == null)
            {
                ShowError(error);
            }
            else
            {
                // The exchange is not awaited, so true returns at once and the redirect is not
                // loaded while the requests run.
                ExchangeCodeAsync(code);
            }
            return true;
        }

        private async void ExchangeCodeAsync(string code)
        {
            try
            {
                // The guard covers only the two requests. It is disposed before FinishAsync, which
                // opens its own guard.
                using (MakeAsyncTaskGuard())
                using (var httpClient = HttpClientFactory.Create(c => c.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"))))
                {
                    // An authorization_code grant that carries the client's id and secret and the
                    // same redirect uri, sent as the request body.
                    var request = new JObject
                    {
                        { "grant_type", "authorization_code" },
                        { "client_id", m_client.ClientId },
                        { "client_secret", m_client.ClientSecret },
                        { "code", code },
                        { "redirect_uri", JiraDataClient.RedirectUri },
                    };
                    // "token" has no leading slash, so it resolves relative to the base's last
                    // path segment, unlike "/authorize", which replaces the whole path.
                    using (var response = await httpClient.PostAsync(new Uri(new Uri(JiraDataClient.JiraCloudOAuthBaseUri), "token"), request.ToHttpContent()))
                    {
                        await response.EnsureJiraSuccessStatusCodeAsync();
                        m_tokens = JiraTokens.CreateTokensFromAuthResponce(await response.Content.ReadAsJObjectAsync());
                    }
                    var resourcesRequest = new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(JiraDataClient.JiraCloudApiBaseUri), "/oauth/token/accessible-resources"));
                    // The new access token goes as a Bearer header to list the sites it can reach.
                    resourcesRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer", m_tokens.AccessToken);
                    using (var response = await httpClient.SendAsync(resourcesRequest))
                    {
                        await response.EnsureJiraSuccessStatusCodeAsync();
                        // Collects the site ids of the host's Jira clients. With no host or no
                        // clients the list is empty, so no site is filtered out.
                        var connected = m_client.Host?.Clients?.OfType<IJiraRemoteDataClient>().Select(c => c.Resource?.Id).ToList() ?? new List<string>();
                        var resources = (await response.Content.ReadAsJArrayAsync()).ToObject<List<JiraResource>>();
                        // Every site returned here is marked as a Cloud connection.
                        resources.ForEach(r => r.ConnectionType = EmjRemoteConnectionType.Cloud);
                        // An account with no sites at all gets its own message. This check comes
                        // before the filter, so it is not reported as "all connected".
                        if (!resources.Any())
                        {
                            throw new InvalidOperationException(Properties.Resources.ErrorJiraNoAccessibleResources);
                        }
                        // Sites are dropped by id. For example, with 3 sites of which 1 is
                        // connected, 2 remain and the list is shown.
                        Resources = resources.Where(r => !connected.Contains(r.Id)).ToList();
                        if (!Resources.Any())
                        {
                            throw new InvalidOperationException(Properties.Resources.ErrorJiraAllResourcesConnected);
                        }
                    }
                }
                // A single remaining site is used without asking the user.
                if (Resources.Count() == 1)
                {
                    FinishAsync(Resources.First());
                }
                else
                {
                    DialogState = JiraDataCenterSignInModel.ViewState.ConnectionParams;
                }
            }
            catch (Exception e)
            {
                ShowError(e.Message);
            }
        }

        private async void FinishAsync(JiraResource resource)
        {
            try
            {
                using (MakeAsyncTaskGuard())
                {
                    // With no FinishSignInAsync set, the dialog still closes with true.
                    if (FinishSignInAsync != null)
                    {
                        await FinishSignInAsync(resource, m_tokens);
                    }
                }
                // Runs only when FinishSignInAsync did not throw. An exception there shows the
                // error and leaves the dialog open.
                RequestClose(true);
            }
            catch (Exception e)
            {
                ShowError(e.Message);
            }
        }

        private void ShowError(string message)
        {
            // A null message, such as a redirect error with no text, becomes the general sign-in
            // error.
            ErrorMessage = message ?? Properties.Resources.ErrorJiraSignInGeneralError;
            DialogState = JiraDataCenterSignInModel.ViewState.Error;
        }
    }
}
