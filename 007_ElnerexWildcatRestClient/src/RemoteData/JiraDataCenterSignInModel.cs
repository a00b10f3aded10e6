/*
 * Drives a sign-in dialog that connects to an on-premises Jira server using the OAuth 2.0
 * authorization-code exchange. Initialize binds a JiraDataClient and a dialog service. The view
 * then moves through three ViewState pages: connection parameters, a web view where the dialog
 * service navigates the site, and an error page. When the view sends the returned code through
 * TokenCodeCommand, ProcessAccessCodeAsync posts it with the client credentials to the server's
 * token endpoint, builds a JiraResource from BaseUri, hands both to FinishSignInAsync and closes
 * the dialog. Property changes cascade to dependent properties and set a flag that the dialog
 * service's Idle event turns into one command requery.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Input;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraDataCenterSignInModel : JiraBaseWindowViewModel
    {
        #region Fields
        /// <summary>
        /// Set only through DialogService, which keeps the OnIdle subscription on whichever service
        /// is current.
        /// </summary>
        IJiraDataCenterSignInDialogService m_dialogService;
        JiraDataClient m_client;
        ViewState m_viewState;
        /// <summary>
        /// Created on first use by HttpApiClient and then reused for every token request of this
        /// model.
        /// </summary>
        HttpClient m_httpApiClient;
        /// <summary>
        /// Raised by every NotifyPropertyChanged call and cleared by OnIdle, so many changes
        /// between idle cycles cost a single requery.
        /// </summary>
        bool m_invalidateCommandsState;
        string m_baseUri = string.Empty;
        string m_clientId = string.Empty;
        string m_clientSecret = string.Empty;
        /// <summary>
        /// Holds the last value made by BuildNewStateCode; CurrentStateCode reads it without
        /// replacing it, while NewStateCode makes and stores a new one on each read.
        /// </summary>
        string m_stateCode = string.Empty;
        string[] m_scopes = Array.Empty<string>();
        string m_errorMessage = string.Empty;
        /// <summary>
        /// Cryptographic generator used only by BuildNewStateCode.
        /// </summary>
        System.Security.Cryptography.RandomNumberGenerator m_randomGenerator = System.Security.Cryptography.RandomNumberGenerator.Create();
        #endregion

        #region Constructor
        public JiraDataCenterSignInModel()
        {
            InitializeCommands();
        }
        #endregion

        #region Properties
        /// <summary>
        /// Setting this also raises the three page flags, through the cascade in
        /// NotifyPropertyChanged.
        /// </summary>
        public ViewState DialogState
        {
            get => m_viewState;
            set
            {
                if (m_viewState != value)
                {
                    m_viewState = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public JiraDataClient Client
        {
            get => m_client;
            private set
            {
                if (m_client != value)
                {
                    m_client = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public string ClientId
        {
            get => m_clientId;
            set
            {
                if (m_clientId != value)
                {
                    m_clientId = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public string ClientSecret
        {
            get => m_clientSecret;
            set
            {
                if (m_clientSecret != value)
                {
                    m_clientSecret = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public string[] Scopes
        {
            get => m_scopes;
            private set
            {
                if (m_scopes != value)
                {
                    m_scopes = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets new state code.
        /// </summary>
        public string NewStateCode => BuildNewStateCode();

        /// <summary>
        /// Gets current state code.
        /// </summary>
        public string CurrentStateCode => m_stateCode;

        /// <summary>
        /// The same value is sent as redirect_uri in the token request, and the OAuth code exchange
        /// expects it to match the one used when the code was issued.
        /// </summary>
        public string RedirectUri => JiraDataClient.RedirectUri;

        /// <summary>
        /// Gets and sets on-premises base Uri.
        /// </summary>
        public string BaseUri
        {
            get { return m_baseUri; }
            set
            {
                if (m_baseUri != value)
                {
                    m_baseUri = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// BaseUri extended by JiraDataClient.JiraRestAuthPath; the token endpoint is this plus a
        /// further token segment.
        /// </summary>
        public string AuthorizationUri =>
            new UriBuilder(BaseUri)
                // note that path is capitalized
                .AddPath(JiraDataClient.JiraRestAuthPath)
                .Uri.AbsoluteUri;

        /// <summary>
        /// Null when Client or its Host is null. Otherwise it is a snapshot list of the non-null
        /// resources of every host client that implements IJiraRemoteDataClient, used for the
        /// duplicate check in ProcessAccessCodeAsync.
        /// </summary>
        public IEnumerable<JiraResource> ExistingResources =>
           Client?.Host?.Clients
               .Where((c) => c is IJiraRemoteDataClient)
               .Cast<IJiraRemoteDataClient>()
               .Select((c) => c.Resource)
               .Where((r) => r != null)
               .ToList();

        public string ErrorMessage
        {
            get => m_errorMessage;
            private set
            {
                if (m_errorMessage != value)
                {
                    m_errorMessage = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// True once the bound client already has a resource with a non-empty Id; a null Client,
        /// Resource or Id gives false. In this mode Initialize prefills credentials and BaseUri,
        /// and the duplicate check is skipped.
        /// </summary>
        public bool IsUpdateTokensMode => !string.IsNullOrEmpty(Client?.Resource?.Id ?? string.Empty);

        /// <summary>
        /// Requires BaseUri to pass UriPath.IsValidHttps and both credentials to be non-empty; it
        /// is the CanExecute condition of ApplyConnectionParamsCommand.
        /// </summary>
        public bool IsReadyConnectionParams =>
            UriPath.IsValidHttps(BaseUri) && !string.IsNullOrEmpty(ClientId) && !string.IsNullOrEmpty(ClientSecret);

        /// <summary>
        /// Each page flag is false while IsBusy, so none is true while busy and at most one is true
        /// otherwise.
        /// </summary>
        public bool IsConnectionParamsState => !IsBusy && (DialogState == ViewState.ConnectionParams);
        public bool IsWebViewState => !IsBusy && (DialogState == ViewState.WebView);
        public bool IsErrorState => !IsBusy && (DialogState == ViewState.Error);
        /// <summary>
        /// Optional callback; when null the dialog still closes with success, but the resource and
        /// tokens go nowhere.
        /// </summary>
        public FinishSignInDelegate FinishSignInAsync { get; set; }

        /// <summary>
        /// Built once, on first read, with a default Accept header for JSON responses.
        /// </summary>
        private HttpClient HttpApiClient
        {
            get
            {
                if (null == m_httpApiClient)
                {
                    m_httpApiClient = HttpClientFactory.Create((client) =>
                    {
                        client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    });
                }

                return m_httpApiClient;
            }
        }
        #endregion

        #region Service methods
        /// <summary>
        /// Gets dialog service.
        /// </summary>
        public IJiraDataCenterSignInDialogService DialogService
        {
            get => m_dialogService;
            private set
            {
                if (m_dialogService != value)
                {
                    // Detaching from the old service before the swap keeps OnIdle wired to one
                    // service at a time.
                    UnsubscribeDialogServiceEvents();
                    m_dialogService = value;
                    SubscribeDialogServiceEvents();

                    NotifyPropertyChanged();
                }
            }
        }
        #endregion

        #region Commands
        public ICommand ApplyConnectionParamsCommand { get; private set; }
        public ICommand ResetStateCommand { get; private set; }
        public ICommand ErrorStateCommand { get; private set; }
        public ICommand TokenCodeCommand { get; private set; }

        /// <summary>
        /// Asks the dialog service to begin navigating and switches to the web view page; with a
        /// null service only the page changes.
        /// </summary>
        private void DoApplyConnectionParamsCommand(object obj)
        {
            DialogService?.StartSiteNavigation();
            DialogState = ViewState.WebView;
        }

        private bool CanApplyConnectionParamsCommand(object obj) => IsReadyConnectionParams;

        private void DoResetStateCommand(object obj)
        {
            // In update mode the connection form is skipped and sign-in restarts in the web view,
            // as Initialize does when the stored parameters are complete.
            if (true == IsUpdateTokensMode)
            {
                DoApplyConnectionParamsCommand(obj);
            }
            else
            {
                DialogState = ViewState.ConnectionParams;
            }
        }

        private void DoErrorStateCommand(object obj)
        {
            // A null parameter yields an empty message.
            ErrorMessage = obj?.ToString() ?? string.Empty;
            DialogState = ViewState.Error;
        }

        private void DoTokenCodeCommand(object obj)
        {
            // Not awaited: the async method reports its own failures through the Error page.
            ProcessAccessCodeAsync(obj.ToString());
        }
        #endregion

        #region Methods
        public void Initialize(JiraDataClient client, IJiraDataCenterSignInDialogService dialogService)
        {
            // Start on the connection form; update mode below may move straight to the web view.
            DialogState = ViewState.ConnectionParams;
            // Assigning the service here subscribes OnIdle to its Idle event.
            DialogService = dialogService;
            Scopes = client.Scopes;
            // Client must be set before the mode check, because IsUpdateTokensMode reads
            // Client.Resource.Id.
            Client = client;

            if (IsUpdateTokensMode)
            {
                ClientId = client.ClientId;
                ClientSecret = client.ClientSecret;
                BaseUri = client.Resource.Url;

                // Complete stored parameters go straight to the web view; otherwise the user
                // corrects them on the form.
                DialogState = true == IsReadyConnectionParams ? ViewState.WebView : ViewState.ConnectionParams;
            }

            // Each Initialize call makes a fresh state code, readable afterwards through
            // CurrentStateCode.
            BuildNewStateCode();
        }

        /// <summary>
        /// Notifies that a property value has changed.
        /// </summary>
        /// <param name="propertyName">Name of the changed property.
        /// Automatically filled by the compiler when the parameter is omitted.</param>
        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // Computed properties have no setters of their own, so the change of a source property
            // raises the ones that depend on it.
            switch (propertyName)
            {
                case nameof(Client):
                    {
                        // This nested call passes back through this override, matches no case and
                        // only sets the flag.
                        NotifyPropertyChanged(nameof(IsUpdateTokensMode));
                        break;
                    }

                case nameof(IsBusy):
                case nameof(DialogState):
                    {
                        NotifyPropertyChanged(
                            nameof(IsConnectionParamsState),
                            nameof(IsWebViewState),
                            nameof(IsErrorState));
                        break;
                    }

                case nameof(BaseUri):
                    {
                        NotifyPropertyChanged(
                            nameof(AuthorizationUri),
                            nameof(IsReadyConnectionParams));
                        break;
                    }

                case nameof(ClientId):
                case nameof(ClientSecret):
                    {
                        NotifyPropertyChanged(
                            nameof(IsReadyConnectionParams));
                        break;
                    }
            }

            // Commands need to be invalidated when any observed property value changes (e.g., button state),
            // so call CommandManager.InvalidateRequerySuggested() via idle action.
            m_invalidateCommandsState = true;
        }

        /// <summary>
        /// Invalidate command states (force commands to repeat requery suggestion).
        /// </summary>
        /// <param name="sender">Sender object.</param>
        /// <param name="e">Event arguments.</param>
        void OnIdle(object sender, EventArgs e)
        {
            // Runs on each Idle event of the dialog service. The flag check keeps idle cycles with
            // no property changes from forcing a requery.
            if (true == m_invalidateCommandsState)
            {
                m_invalidateCommandsState = false;
                CommandManager.InvalidateRequerySuggested();
            }
        }

        private string BuildNewStateCode()
        {
            // Four random bytes give one Int32, and masking with int.MaxValue clears the sign bit
            // so the code is never negative. For example, bits 0xFFFFFFFB (-5) become 2147483643;
            // the decimal text has 1 to 10 digits.
            var bytes = new byte[4];
            m_randomGenerator.GetBytes(bytes);
            m_stateCode = (BitConverter.ToInt32(bytes, 0) & int.MaxValue).ToString();
            return m_stateCode;
        }

        private void InitializeCommands()
        {
            // Only ApplyConnectionParamsCommand is given a CanExecute predicate, tied to
            // IsReadyConnectionParams.
            ApplyConnectionParamsCommand = new RelayCommand(DoApplyConnectionParamsCommand, CanApplyConnectionParamsCommand);
            ResetStateCommand = new RelayCommand(DoResetStateCommand);
            ErrorStateCommand = new RelayCommand(DoErrorStateCommand);
            TokenCodeCommand = new RelayCommand(DoTokenCodeCommand);
        }

        private void SubscribeDialogServiceEvents()
        {
            // Null on the first assignment or when the service is cleared, leaving nothing to
            // attach to.
            if (null == m_dialogService)
            {
                return;
            }

            m_dialogService.Idle += OnIdle;
        }

        private void UnsubscribeDialogServiceEvents()
        {
            // Same guard as in SubscribeDialogServiceEvents, for the old service being replaced.
            if (null == m_dialogService)
            {
                return;
            }

            m_dialogService.Idle -= OnIdle;
        }

        async void ProcessAccessCodeAsync(string accessCode)
        {
            try
            {
                // The guard is disposed when the block exits, whether the exchange completes or
                // throws.
                using (MakeAsyncTaskGuard())
                {
                    JiraTokens token = null;
                    JiraResource resource = null;
                    // Form of token request is described here:
                    // https://developer.atlassian.com/cloud/jira/platform/oauth-2-3lo-apps/#implementing-the-oauth-2-0--3lo--flow
                    // But the only way I found to make it work is to send form encoded url request.
                    var requestParameters = new List<KeyValuePair<string, string>>
                    {
                        new KeyValuePair<string, string>("client_id", ClientId),
                        new KeyValuePair<string, string>("client_secret",  ClientSecret),
                        new KeyValuePair<string, string>("grant_type", "authorization_code"),
                        new KeyValuePair<string, string>("code", accessCode),
                        new KeyValuePair<string, string>("redirect_uri", RedirectUri),
                    };
                    // Token endpoint: AuthorizationUri with a further token path segment.
                    var uriBuilder = new UriBuilder(AuthorizationUri).AddPath("token");
                    // Send token request and handle response
                    using (var resp = await HttpApiClient.PostAsync(
                        uriBuilder.Uri,
                        // here is content type form encoded
                        new FormUrlEncodedContent(requestParameters)))
                    {
                        // If this throws, the general catch below puts its message on the Error
                        // page and the dialog stays open.
                        await resp.EnsureJiraSuccessStatusCodeAsync();

                        // Tokens are parsed from the JSON body of the response.
                        token = JiraTokens.CreateTokensFromAuthResponce(await resp.Content.ReadAsJObjectAsync());
                        // The Id is derived from BaseUri alone, so two sign-ins to the same server
                        // give the same Id; Name is only the host part of BaseUri.
                        resource = new JiraResource()
                        {
                            ConnectionType = EmjRemoteConnectionType.OnPremises,
                            Id = JiraResourceUtilities.BuildOnPremisesId(BaseUri),
                            Name = new Uri(BaseUri).Host,
                            Url = BaseUri,
                            Scopes = Scopes,
                            ClientId = ClientId,
                            ClientSecret = ClientSecret,
                        };

                        // Only a new connection is checked against ExistingResources; in update
                        // mode the resource is expected to be listed already.
                        if (false == IsUpdateTokensMode)
                        {
                            if (ExistingResources?.Any((e) => e.Id == resource.Id) ?? false)
                            {
                                // Caught below, so a duplicate server ends on the Error page
                                // instead of closing the dialog.
                                throw new Exception(Properties.Resources.ErrorJiraAllResourcesConnected);
                            }
                        }

                        if (null != FinishSignInAsync)
                        {
                            // Awaited before closing, so a failure in the callback also lands on
                            // the Error page.
                            await FinishSignInAsync(resource, token);
                        }

                        // Reached only after the tokens were parsed and the callback finished.
                        RequestClose(true);
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation closes the dialog without success and without an error message;
                // this catch must stay before the general one, or it would never be reached.
                RequestClose(false);
            }
            catch (Exception ex)
            {
                // Any other failure keeps the dialog open on the Error page, from which
                // ResetStateCommand moves it back to the form or the web view.
                ErrorMessage = ex.Message;
                DialogState = ViewState.Error;
            }
        }
        #endregion

        /// <summary>
        /// Pages of the dialog; the Is...State properties expose the current one to the view,
        /// masked while busy.
        /// </summary>
        public enum ViewState
        {
            ConnectionParams,
            WebView,
            Error
        }

        /// <summary>
        /// Receives the built resource and the parsed tokens before the dialog closes with success.
        /// </summary>
        public delegate Task FinishSignInDelegate(JiraResource resource, JiraTokens token);
    }
}
