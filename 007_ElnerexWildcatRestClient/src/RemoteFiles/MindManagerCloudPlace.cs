using ExtremeParallel;
using Elnerex.IO.Log;
using Elnerex.IO.Utilities;
using Elnerex.UI;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud;
using Elnerex.Wildcat.RestClient.Utils;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// MindManager Cloud service place
    /// </summary>
    public class MindManagerCloudPlace : IMindManagerCloudRemoteFilePlace, IRemoteFilePlaceEx, IRemoteFilePlace, IRemoteFilePlaceErrorHandling, IDisposable
    {
        #region Static Fields

        /// <summary>
        /// The default field set: owner and the path collection.
        /// </summary>
        private const RemoteItem.EmjFields c_defaultApiFields = RemoteItem.EmjFields.Owner |
                                                                RemoteItem.EmjFields.PathCollection;

        // default maximum number of items returned by a list
        private const int c_maxItemCount = 500;

        /// character used during default translations to avoid undefined symbols
        private const char c_replacementSymbol = '-';

        /// default language 
        private const string c_defaultLang = "en";

        /// <summary>
        /// Added to the system's invalid characters in ValidatePathName, so these are replaced even
        /// where the system would allow them.
        /// </summary>
        private static readonly char[] c_reservedSymbols = new char[] { '\\', '/', '*', '?' };

        #endregion

        private HttpClient m_httpFileClient;

        #region Constructor

        /// <summary>
        /// Constructor of MCloudPlace.
        /// </summary>
        /// <param name="accessToken"></param>
        /// <param name="refreshToken"></param>
        public MindManagerCloudPlace(string accessToken, string refreshToken)
        {
            // The tokens come as AccessToken and RefreshToken gave them (encoded for the registry);
            // they go to the desktop client when the host hands it in.
            m_accessToken = DecodeField(accessToken);
            m_refreshToken = DecodeField(refreshToken);
        }

        private readonly string m_accessToken;
        private readonly string m_refreshToken;
        private IRemoteFileClientHost m_host;

        #endregion

        /// <summary>
        /// Service id for web service
        /// </summary>
        public static string ServiceId 
        { 
            get 
            {
                return "mmcloud-service";
            }
        }

        /// <summary>
        /// Raised when the session of the current user changes
        /// </summary>
        public event EventHandler SessionChanged;

        /// <summary>
        /// Raised when the user signs out from the browse dialog
        /// </summary>
        public event EventHandler UiLoggedOut;

        #region Private properties

        /// <summary>
        /// The desktop server client
        /// </summary>
        private IDesktopServerClient DesktopClient => Host?.DesktopServerClient;

        /// <summary>
        /// Downloads and uploads use this client, not DesktopClient.CommonClient, because they go
        /// to the URLs returned by the storage endpoint instead of the service API.
        /// </summary>
        private HttpClient FileClient => GetFileHttpClient();

        /// <summary>
        /// Whether the current user has been initialized
        /// </summary>
        private bool IsInitialized => DesktopClient != null && CurrentUser != null;

        private RemoteItem LastOpenFolder { get; set; }

        private RemoteItem LastSaveFolder { get; set; }

        private List<Tuple<string, RemoteBase>> OpenPath { get; set; }

        private List<Tuple<string, RemoteBase>> SavePath { get; set; }

        /// <summary>
        /// Together with "0" for All Files and "1" for Shared With Me, these ids mark the virtual
        /// folders that IsRoot, IsSharedWithMe and IsPersonalFolder test for.
        /// </summary>
        private static string PersonalFolderId => "2";

        private static string RootFolderName => Properties.Resources.AllFilesLabel;

        private static string SharedWithMeName => Properties.Resources.SharedWithMe;

        /// <summary>
        /// Built again on every read, so Owner always reflects the current CurrentUser; changes
        /// made to a returned instance are not kept.
        /// </summary>
        private RemoteFolder RootFolderInfo =>
            new RemoteFolder("0") { Name = RootFolderName, FolderType = RemoteFolder.EmjFolderType.Root, Permissions = new RemotePermissions { CanOpen = true, CanEdit = false, CanRename = false, CanDelete = false }, Owner = CurrentUser };

        private RemoteFolder PersonalFolderInfo =>
            new RemoteFolder(PersonalFolderId) { Name = string.Format(Properties.Resources.MyFilesDrive, Properties.Resources.MindManagerCloudServiceName), FolderType = RemoteFolder.EmjFolderType.Drive, Permissions = new RemotePermissions { CanOpen = true, CanEdit = true, CanRename = false, CanDelete = false }, PathCollection = new List<RemoteBase>{new RemoteBase("0"){ Name = RootFolderName } }, Owner = CurrentUser };

        private RemoteFolder SharedWithMeFolderInfo =>
            new RemoteFolder("1") { Name = SharedWithMeName, FolderType = RemoteFolder.EmjFolderType.SharedWithMe, Permissions = new RemotePermissions { CanOpen = true, CanEdit = false, CanRename = false, CanDelete = false }, PathCollection = new List<RemoteBase> { new RemoteBase("0") { Name = RootFolderName } }, Owner = CurrentUser };

        #endregion

        #region Common methods

        /// <summary>
        /// Encyript a field to be stored as a registry key
        /// </summary>
        /// <param name="field"> The field to encript</param>
        /// <returns></returns>
        private string EncodeField(string field)
        {
            if (!string.IsNullOrEmpty(field))
            {
                // Empty or null values are never encoded; they become an empty string.
                return MmRegistryUtilities.EncodeSecureMmRegistryValue(field, "REGISTRY_ENCODING_PASSPHRASE_PLACEHOLDER");
            }
            return string.Empty;
        }

        private static string DecodeField(string field)
        {
            return string.IsNullOrEmpty(field) ? string.Empty : MmRegistryUtilities.DecodeSecureMmRegistryValue(field, "REGISTRY_ENCODING_PASSPHRASE_PLACEHOLDER");
        }

        /// <summary>
        /// Checks whether this file is shared with the current user
        /// </summary>
        /// <param name="item"></param>
        private bool IsSharedWithMeFile(RemoteItem item, RemoteItem parentItem = default)
        {
            // Only files can count as shared with the current user; folders never do.
            var itemIsShared = item is RemoteFile;

            if (itemIsShared)
            {
                // When a parent is given, the file inherits the shared-with-me status of that
                // parent. Otherwise the owner is compared first by reference, then by login
                // without regard to case. CurrentUser must be set here, because its Login is read
                // without a null check.
                itemIsShared = parentItem != default ? IsSharedWithMe(parentItem) : 
                    item.Owner != (object)CurrentUser && !string.Equals(item.Owner?.Login, CurrentUser.Login, StringComparison.OrdinalIgnoreCase);
            }

            return itemIsShared;
        }

        /// <summary>
        /// Checks whether this file is owned by the current user
        /// </summary>
        /// <param name="item"></param>
        private bool IsOwnedByMe(RemoteItem item, RemoteItem parentItem = default)
        {
            // Folders always count as owned, so FillItemInfoAsync never fetches their permissions
            // and gives them full rights.
            return item is RemoteFolder || !IsSharedWithMeFile(item, parentItem);
        }

        /// <summary>
        /// Assign owner properties to file
        /// </summary>
        /// <param name="item"></param>
        private void SetOwnedByMe(RemoteItem item)
        {
            // Owner
            item.Owner = CurrentUser;

            // Permissions
            item.Permissions = new RemotePermissions
            {
                CanOpen = true, CanEdit = true, CanDelete = true, CanRename = true
            };
        }

        /// <summary>
        /// Add owner if it has permissions to modify
        /// </summary>
        /// <param name="item"></param>
        /// <param name="permission"></param>
        private void AddOwner(RemoteItem item, CloudPermission permission = null)
        {
            // A permission answer from the server decides by its IsOwner flag, with a missing flag
            // counting as not owner. Without one, an item with no owner at all is taken to belong
            // to the current user.
            if (permission != null ? permission.IsOwner.GetValueOrDefault() : item.Owner == null)
            {
                // this is a MM Cloud owned file
                SetOwnedByMe(item);
            }
        }

        private void AddRootFoldersToPath(RemoteItem item, RemoteItem parentItem = default)
        {
            // The three virtual folders sit at the top of the tree and already carry their own
            // path; prefixing them would put them inside themselves.
            if (IsRoot(item) || IsSharedWithMe(item) || IsPersonalFolder(item))
            {
                // no need to add root folders again
                return;
            }

            // Folders are always placed under All Files and the personal folder, whatever their
            // parent; only files can be put under Shared With Me.
            if (item is RemoteFolder)
            {
                List<RemoteBase> folders = new List<RemoteBase>();
                folders.Add(RootFolderInfo);
                folders.Add(PersonalFolderInfo);
                // The server path is appended after the virtual folders, so the result reads
                // top-down: All Files, then the drive, then the server folders.
                folders.AddRange(item.PathCollection);
                item.PathCollection = folders;
            }
            else if (item is RemoteFile)
            {
                var isSharedWithMe = IsSharedWithMeFile(item, parentItem);
                // A shared file is shown under All Files and Shared With Me, and an own file under
                // All Files and the personal folder. The parent decides which, as in
                // IsSharedWithMeFile.
                List<RemoteBase> folders = isSharedWithMe ?
                    new List<RemoteBase> { RootFolderInfo, SharedWithMeFolderInfo } :
                    new List<RemoteBase> { RootFolderInfo, PersonalFolderInfo };
                folders.AddRange(item.PathCollection);
                item.PathCollection = folders;
            }
        }

        private async Task FillItemInfoAsync(RemoteItem item, RemoteItem parentItem, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost)
        {
            // Permissions are fetched only when they are still unset and the caller asked for
            // them; an item that already has permissions is left untouched.
            if (item.Permissions == null && (requiredFields & RemoteItem.EmjFields.Permissions) != 0)
            {
                // check if it's a root file and if we are the owner
                if (IsOwnedByMe(item, parentItem))
                {
                    SetOwnedByMe(item);
                }
                else
                {
                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "info" },
                        { "type", "permissions" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage")
                        .AddPath(item.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                    {
                        // If the server marks the item as owned, the rights from the response are
                        // replaced by full owner rights.
                        var permission = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudPermissionInfo>().Info;
                        item.Permissions = permission.ToRemotePermissions();
                        if (permission.IsOwner.GetValueOrDefault())
                        {
                            SetOwnedByMe(item);
                        }
                    }
                }
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Do a HTTP GET request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="ensureOk"> Whether the response should have sucessfull status code</param>
        private Task<HttpResponseMessage> DoGetAsync(Uri uri, IRemoteRequestHost requestHost, bool ensureOk = true)
        {
            // The caller's token is passed both to the HTTP call and to DoRequest. Request headers
            // are set on each send with the access token current at that moment.
            return DoRequest(() => DesktopClient.CommonClient.GetAsync(uri, r => DesktopClient.SetRequestHeaders(r, withJsonHeader: true, withIdToken: true), RemoteRequestHost.GetCancellationToken(requestHost)), RemoteRequestHost.GetCancellationToken(requestHost), ensureOk);
        }

        /// <summary>
        /// Do a HTTP PUT request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="content"> The message content</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="ensureOk"> Whether the response should have sucessfull status code</param>
        private Task<HttpResponseMessage> DoPutAsync(Uri uri, HttpContent content, IRemoteRequestHost requestHost, bool ensureOk = true)
        {
            return DoRequest(() => DesktopClient.CommonClient.PutAsync(uri, content, r => DesktopClient.SetRequestHeaders(r, withJsonHeader: true, withIdToken: true), RemoteRequestHost.GetCancellationToken(requestHost)), RemoteRequestHost.GetCancellationToken(requestHost), ensureOk);
        }

        /// <summary>
        /// Do a HTTP POST request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="content"> The message content</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="ensureOk"> Whether the response should have sucessfull status code</param>
        private Task<HttpResponseMessage> DoPostAsync(Uri uri, HttpContent content, IRemoteRequestHost requestHost, bool ensureOk = true)
        {
            return DoRequest(() => DesktopClient.CommonClient.PostAsync(uri, content, r => DesktopClient.SetRequestHeaders(r, withJsonHeader: true, withIdToken: true), RemoteRequestHost.GetCancellationToken(requestHost)), RemoteRequestHost.GetCancellationToken(requestHost), ensureOk);
        }

        /// <summary>
        /// Do a HTTP DELETE request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="ensureOk"> Whether the response should have sucessfull status code</param>
        private Task<HttpResponseMessage> DoDeleteAsync(Uri uri, IRemoteRequestHost requestHost, bool ensureOk = true)
        {
            return DoRequest(() => DesktopClient.CommonClient.DeleteAsync(uri, r => DesktopClient.SetRequestHeaders(r, withJsonHeader: true, withIdToken: true), RemoteRequestHost.GetCancellationToken(requestHost)), RemoteRequestHost.GetCancellationToken(requestHost), ensureOk);
        }

        /// <summary>
        /// Do a HTTP DOWNLOAD request in chunks
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        private async Task DoDownloadAsync(Uri uri, string tragetFilePath, IRemoteRequestHost requestHost)
        {
            // The stream comes from the separate file client, so the request carries none of the
            // desktop client's headers; it relies on the URL handed back by the server.
            // FileMode.Create truncates any existing file at the target path.
            using (var dataStream = await FileClient.GetStreamAsync(uri))
            using (var fileStream = new FileStream(tragetFilePath, FileMode.Create, FileAccess.Write, FileShare.Read, RemoteConstants.FileBufferSize, useAsync: true))
            {
                // Copies in chunks with a per-chunk timeout, so a stalled transfer fails even
                // while the overall 30-minute client timeout has not run out. Cancelling the
                // caller's token stops the copy and leaves a partial file behind.
                await dataStream.CopyToAsync(fileStream, RemoteConstants.DownloadChunkSize, RemoteConstants.DownloadChunkTimeout, RemoteConstants.DownloadChunkTimeoutMethod, RemoteRequestHost.GetCancellationToken(requestHost));
            }
        }

        /// <summary>
        /// Do a HTTP UPLOAD request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        private async Task DoUploadAsync(Uri uri, string sourceFilePath, IRemoteRequestHost requestHost)
        {
            using (var fileStream = new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.Read, RemoteConstants.FileBufferSize, useAsync: true))
            {
                var uploadContent = new StreamContent(fileStream);
                using (var response = await FileClient.PutAsync(uri, uploadContent, RemoteRequestHost.GetCancellationToken(requestHost)))
                {
                    // An upload failure throws from the status check before the method returns.
                    response.EnsureSuccessStatusCode();
                }
            }
        }

        /// <summary>
        /// Do a Http Request
        /// </summary>
        /// <param name="uri"> The URI</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="ensureOk"> Whether the response should have sucessfull status code</param>
        private async Task<HttpResponseMessage> DoRequest(Func<Task<HttpResponseMessage>> requestFunction, CancellationToken cancellationToken, bool ensureOk)
        {
            // The desktop client is told not to check the status itself (false), so the check
            // below can use MindManagerErrorException, which builds the error from the response.
            var response = await DesktopClient.DoRequest(requestFunction, cancellationToken, false);
            if (ensureOk)
            {
                // Only when ensureOk is true; with false the caller gets the response back
                // whatever its status and must inspect it.
                await MindManagerErrorException.EnsureSuccessStatusCodeAsync(response);
            }
            return response;
        }

        /// <summary>
        /// Create a http client to download files
        /// </summary>
        /// <returns></returns>
        private HttpClient GetFileHttpClient()
        {
            // Created on first use and reused until Dispose sets it back to null; after that the
            // next access creates a new client.
            if (m_httpFileClient == null)
            {
                m_httpFileClient = HttpClientFactory.Create(client =>
                {
                    // Thirty minutes, so that large map transfers are not cut off by the default
                    // HttpClient timeout.
                    client.Timeout = new System.TimeSpan(0, 30, 0);
                });
            }

            return m_httpFileClient;
        }

        /// <summary>
        /// Builds an url to request a valid token
        /// </summary>
        /// <returns></returns>
        private string BuildTokenUri()
        {
            // An empty string, not null, when there is no desktop client or URL.
            var registrationUrl = DesktopClient?.Url ?? string.Empty;

            if (!string.IsNullOrEmpty(registrationUrl))
            {
                registrationUrl = new UriBuilder(registrationUrl).AddPath("newToken").Uri.ToString();
            }

            return registrationUrl;
        }

        private static void LogException(Exception e, [CallerMemberName] string methodName = null)
        {
            // The calling method's name is filled in by the compiler and logged under the "REST"
            // category.
            ClientLogManager.LogExceptionAsError(e, "REST", nameof(MindManagerCloudPlace) + "." + (methodName ?? string.Empty));
        }

        private static Exception FlattenException(Exception e)
        {
            return MindManagerCloudErrorInfo.FlattenException(e);
        }

        #endregion

        #region IRemoteFilePlaceEx implementation

        /// <summary>
        /// Host property
        /// </summary>
        public IRemoteFileClientHost Host
        {
            get => m_host;
            set
            {
                m_host = value;
                // A client that has no session yet takes the tokens this place was created with.
                if (DesktopClient is IDesktopServerClientInternal client && string.IsNullOrEmpty(client.RefreshToken) && !string.IsNullOrEmpty(m_refreshToken))
                {
                    client.RefreshToken = m_refreshToken;
                    client.IdToken = m_accessToken;
                }
            }
        }

        /// <summary>
        /// The current user
        /// </summary>
        public RemoteUser CurrentUser { get; private set; }

        /// <summary>
        /// Gets the registry token
        /// </summary>
        public string AccessToken => EncodeField(DesktopClient?.IdToken);

        /// <summary>
        /// Gets the registry refresh token
        /// </summary>
        public string RefreshToken => EncodeField((DesktopClient as IDesktopServerClientInternal)?.RefreshToken);

        /// <summary>
        /// Whether IsLockSupported is supported
        /// </summary>
        public bool IsLockSupported => false;

        /// <summary>
        /// Whether IsManualLockSupported is supported
        /// </summary>
        public bool IsManualLockSupported => IsLockSupported;

        /// <summary>
        /// Whether IsCheckOutSupported is supported
        /// </summary>
        public bool IsCheckOutSupported => false;

        /// <summary>
        /// Whether IsCheckOutRequired is supported
        /// </summary>
        public bool IsCheckOutRequired => false;

        /// <summary>
        /// Whether IsOverrideSupported is supported
        /// </summary>
        public bool IsOverrideSupported => false;

        /// <summary>
        /// Whether IsDiscardCheckOutSupported is supported
        /// </summary>
        public bool IsDiscardCheckOutSupported => false;

        /// <summary>
        /// Whether IsVersionSupported is supported
        /// </summary>
        public bool IsVersionSupported => false;

        /// <summary>
        /// The maximum files‘ download/upload concurrency count
        /// </summary>
        public int MaxConcurrencyCount => 4;

        /// <summary>
        /// Do a login with the provided credentials
        /// </summary>
        /// <param name="domain"> Login domain</param>
        /// <param name="username"> Login username</param>
        /// <param name="password"> Login password</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <returns></returns>
        public bool Login(string domain, string username, string password, IRemoteRequestHost requestHost)
        {
            return false;
        }

        /// <summary>
        /// Do a login 
        /// </summary>
        /// <returns></returns>
        public bool Login(IRemoteRequestHost requestHost)
        {
            try
            {
                // The login task is started before the synchronization context is set; the dialog
                // only waits for it.
                Task<bool> login = InitAsync(requestHost);
                RestSyncronizationContext.SetSynchronizationContext();
                using (Elnerex.UI.Controls.ProgressForm progressDialog = new Elnerex.UI.Controls.ProgressForm(Properties.Resources.WaitLabel, RemoteUIUtils.LoginVisibilityDelay))
                {
                    // The progress dialog is closed whether the login task completes, faults or is
                    // cancelled. Because the close is posted, it runs on the UI thread that shows
                    // the dialog.
                    login.ContinueWith(t => RestSyncronizationContext.Post(_ =>
                    {
                        progressDialog?.Close();
                    }, null));
                    // ShowDialog blocks until the continuation above closes the form. The form
                    // appears only after LoginVisibilityDelay, so a quick login shows no dialog.
                    progressDialog.ShowDialog(Host != null ? RemoteRequestHost.GetHostWindow(Host) : null);
                }
                // A failed login throws here, so it reaches the message box below.
                login.GetAwaiter().GetResult();
            }
            catch (Exception e)
            {
                LogException(e);
                var title = Properties.Resources.LogInFailed;
                var errorInfo = GetErrorInfo(e);
                var error = string.Format(Properties.Resources.ErrorFormat, errorInfo.Code, errorInfo.Description);
                Elnerex.UI.Controls.MessageBox.Show(title + "\n\n" + error, Properties.Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }
            // The outcome is read from IsInitialized, not from the task's result, so the return
            // value reflects whatever state the login reached.
            return IsInitialized;
        }

        /// <summary>
        /// Refresh or request the new access token
        /// </summary>
        /// <returns></returns>
        public async Task<bool> RefreshAccessTokenAsync(CancellationToken cancellationToken = default)
        {
            // False only when there is no desktop client; every failure to refresh is thrown, not
            // returned as false.
            var result = false;

            if (DesktopClient != null)
            {
                try
                {
                    await DesktopClient.RefreshAccessTokenAsync(cancellationToken).ConfigureAwait(false);
                    result = true;
                }
                catch (OperationCanceledException e)
                {
                    // The helper is given the caller's token so that it can treat a cancellation
                    // the caller did not request differently; otherwise the original cancellation
                    // is rethrown.
                    e.ThrowHttpClientTimeoutIfRequired(cancellationToken, FlattenException);
                    throw;
                }
                catch (Exception ex)
                {
                    LogException(ex);
                    throw FlattenException(ex);
                }
            }

            return result;
        }

        /// <summary>
        /// Initilizes the current user
        /// </summary>
        /// <returns></returns>
        public async Task<bool> InitAsync(IRemoteRequestHost requestHost)
        {
            // Runs only until CurrentUser is set; later calls return at once with no request.
            // Without a desktop client it returns false and nothing is thrown.
            if (!IsInitialized && DesktopClient != null)
            {
                try
                {
                    // CurrentUser is set before the init POST, so the session counts as
                    // initialized even if that POST fails.
                    CurrentUser = (await DesktopClient.FetchUserInfoAsync(RemoteRequestHost.GetCancellationToken(requestHost)))
                        .ToObject<CloudAccount>()
                        .ToRemoteUser();

                    // This POST tells the server to prepare the user's storage root. Any failure
                    // here is ignored, and the login still succeeds.
                    try
                    {
                        var queryParameters = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "init" },
                            { "email", CurrentUser.Login },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        // The init POST addresses the storage root "/".
                        var uri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath("/")
                            .AddQuery(queryParameters).Uri;

                        using (var response = await DoPostAsync(uri, null, requestHost))
                        {
                            // Do nothing with result
                        }
                    }
                    catch
                    {
                        //do nothing if could not send mmclient to create user root
                    }

                    // Raised only after a successful user fetch, and also when the init POST
                    // failed.
                    SessionChanged?.Invoke(this, EventArgs.Empty);
                }
                catch (OperationCanceledException e)
                {
                    e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                    throw;
                }
                catch (Exception e)
                {
                    LogException(e);
                    throw FlattenException(e);
                }
            }

            return IsInitialized;
        }

        /// <summary>
        /// Logs out the current user
        /// </summary>
        public void Logout(IRemoteRequestHost requestHost)
        {
            try
            {
                // Sign-out is local only: clearing CurrentUser makes the next operation fetch the
                // user again. The browse locations remembered here are kept.
                CurrentUser = null;
                SessionChanged?.Invoke(this, EventArgs.Empty);
            }
            catch (Exception e)
            {
                LogException(e);
                var title = Properties.Resources.LogOutFailed;
                var errorInfo = GetErrorInfo(e);
                var error = string.Format(Properties.Resources.ErrorFormat, errorInfo.Code, errorInfo.Description);
                Elnerex.UI.Controls.MessageBox.Show(title + "\n\n" + error, Properties.Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }
        }
        #endregion

        #region IRemoteFilePlace implementation

        /// <summary>
        /// Open and browse the file tree in the server
        /// </summary>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="mode"> Indicates access rights (r, rw...)</param>
        /// <param name="fileExtensions"> A list of file extensions to open</param>
        /// <returns></returns>
        public RemoteFile OpenFile(IRemoteRequestHost requestHost, EmjOpenFileMode mode = EmjOpenFileMode.Open, List<string> fileExtensions = null)
        {
            // Cancelling or a failure returns a file with an empty id rather than null.
            RemoteFile fileSelected = new MindManagerCloudFile(string.Empty);
            try
            {
                // The header icon is scaled for the DPI of the host window.
                var headerIconSize = BrowseRemoteFileForm.HeaderIconSize.ScaleByDpi(RemoteRequestHost.GetHostWindow(Host));
                var browseType = BrowseRemoteFileForm.ConvertToBrowseFormType(mode);
                using (var headerIcon = Properties.Resources.SvgMindManagerCloud.RenderSvg(headerIconSize))
                using (var browseDlg = new BrowseRemoteFileForm(this, browseType, fileExtensions, string.Empty, string.Empty, "0")
                {
                    // icon
                    Icon = headerIcon != null ? System.Drawing.Icon.FromHandle(headerIcon.GetHicon()) : null,

                    // set the icon path for this place
                    CurrentFolderInfo = LastOpenFolder,
                    CurrentPath = OpenPath
                })
                {
                    // do the browse
                    if (browseDlg.ShowDialog(Host != null ? RemoteRequestHost.GetHostWindow(Host) : null) == DialogResult.OK)
                    {
                        // The folder and path are remembered so that the next Open or Select
                        // Folder dialog starts where this one ended.
                        LastOpenFolder = browseDlg.CurrentFolderInfo;
                        OpenPath = browseDlg.CurrentPath;
                        fileSelected = browseDlg.SelectedFileInfo;

                        //if user signed out, signal it. This is not allowed in openfile.
                    }
                    else if (browseDlg.IsSignedOut)
                    {
                        // A sign-out in the dialog forgets both the open and the save locations,
                        // so a different user does not start in the previous user's folders.
                        LastOpenFolder = null;
                        LastSaveFolder = null;
                        OpenPath = null;
                        SavePath = null;
                        UiLoggedOut?.Invoke(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception e)
            {
                LogException(e);
                var title = Properties.Resources.BrowseFailed;
                var errorInfo = GetErrorInfo(e);
                var error = string.Format(Properties.Resources.ErrorFormat, errorInfo.Code, errorInfo.Description);
                Elnerex.UI.Controls.MessageBox.Show(title + "\n\n" + error, Properties.Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }

            return fileSelected;
        }

        /// <summary>
        /// Open and browse the folder tree in the server
        /// </summary>
        /// <returns></returns>
        public RemoteFolder OpenFolder()
        {
            return OpenFolder(RemoteRequestHost.Empty);
        }

        /// <summary>
        /// Open and browse the folder tree in the server
        /// </summary>
        /// <param name="host"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <returns></returns>
        public RemoteFolder OpenFolder(IRemoteRequestHost host)
        {
            // Stays null when the dialog is cancelled or no folder was selected.
            RemoteFolder remoteFolder = null;
            try
            {
                var headerIconSize = BrowseRemoteFileForm.HeaderIconSize.ScaleByDpi(RemoteRequestHost.GetHostWindow(Host));
                using (var headerIcon = Properties.Resources.SvgMindManagerCloud.RenderSvg(headerIconSize))
                using (var browseDlg = new BrowseRemoteFileForm(this,
                    BrowseRemoteFileForm.EmjBrowseFormType.SelectFolder, null, string.Empty, string.Empty, "0")
                {
                    // icon
                    Icon = headerIcon != null ? System.Drawing.Icon.FromHandle(headerIcon.GetHicon()) : null,

                    // set the icon path for this place
                    CurrentFolderInfo = LastOpenFolder,
                    CurrentPath = OpenPath
                })
                {
                    // do the browse
                    if (browseDlg.ShowDialog(Host != null ? RemoteRequestHost.GetHostWindow(Host) : null) == DialogResult.OK)
                    {
                        LastOpenFolder = browseDlg.CurrentFolderInfo;
                        OpenPath = browseDlg.CurrentPath;
                        // OK with no selected folder id still records the location but returns
                        // null.
                        if (!string.IsNullOrEmpty(browseDlg.SelectedFolderId))
                        {
                            remoteFolder = new RemoteFolder(browseDlg.SelectedFolderId) { Name = browseDlg.SelectedFolderName };
                            remoteFolder.PathCollection = browseDlg.SelectedFolderPathCollection?.Cast<RemoteBase>().ToList();
                        }

                        //if user signed out, signal it. This is not allowed in openfile.
                    }
                    else if (browseDlg.IsSignedOut)
                    {
                        LastOpenFolder = null;
                        LastSaveFolder = null;
                        OpenPath = null;
                        SavePath = null;
                        UiLoggedOut?.Invoke(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception e)
            {
                LogException(e);
                var title = Properties.Resources.BrowseFailed;
                var errorInfo = GetErrorInfo(e);
                var error = string.Format(Properties.Resources.ErrorFormat, errorInfo.Code, errorInfo.Description);
                Elnerex.UI.Controls.MessageBox.Show(title + "\n\n" + error, Properties.Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }

            return remoteFolder;
        }

        /// <summary>
        /// Save file to the server
        /// </summary>
        /// <param name="filename"> The filename</param>
        /// <param name="selectedExistingFile"> Flag indicating whether to override file with existing file</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        /// <param name="fileExtensions"> A list of file extensions to save as</param>
        /// <returns></returns>
        public RemoteItem SaveFile(ref string filename, out bool selectedExistingFile, IRemoteRequestHost requestHost = null, List<string> fileExtensions = null)
        {
            // Cancelling or a failure returns an item with an empty id.
            RemoteItem remoteItem = new RemoteItem(string.Empty);
            selectedExistingFile = false;
            try
            {
                var headerIconSize = BrowseRemoteFileForm.HeaderIconSize.ScaleByDpi(RemoteRequestHost.GetHostWindow(Host));
                using (var headerIcon = Properties.Resources.SvgMindManagerCloud.RenderSvg(headerIconSize))
                using (var browseDlg = new BrowseRemoteFileForm(this, BrowseRemoteFileForm.EmjBrowseFormType.Save, fileExtensions, filename, string.Empty, "0")
                {
                    // icon
                    Icon = headerIcon != null ? System.Drawing.Icon.FromHandle(headerIcon.GetHicon()) : null,

                    // set the icon path for this place
                    CurrentFolderInfo = LastSaveFolder,
                    CurrentPath = SavePath
                })
                {
                    // do the browse
                    if (browseDlg.ShowDialog(Host != null ? RemoteRequestHost.GetHostWindow(Host) : null) == DialogResult.OK)
                    {
                        // The save location is remembered separately from the open location.
                        LastSaveFolder = browseDlg.CurrentFolderInfo;
                        SavePath = browseDlg.CurrentPath;

                        // When replacing, the existing file is returned; otherwise the folder to
                        // save into is returned together with the new name in filename.
                        selectedExistingFile = browseDlg.IsReplacingFile;

                        // Get the current folder
                        if (selectedExistingFile)
                        {
                            remoteItem = browseDlg.SelectedFileInfo;
                        }
                        else
                        {
                            remoteItem = browseDlg.CurrentFolderInfo;
                        }

                        // filename is written back even when replacing an existing file, so the
                        // caller always receives the name the dialog ended with.
                        filename = browseDlg.Filename;

                        //if user signed out, signal it. This is not allowed in openfile.
                    }
                    else if (browseDlg.IsSignedOut)
                    {
                        LastOpenFolder = null;
                        LastSaveFolder = null;
                        OpenPath = null;
                        SavePath = null;
                        UiLoggedOut?.Invoke(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception e)
            {
                LogException(e);
                var title = Properties.Resources.BrowseSaveFailed;
                var errorInfo = GetErrorInfo(e);
                var error = string.Format(Properties.Resources.ErrorFormat, errorInfo.Code, errorInfo.Description);
                Elnerex.UI.Controls.MessageBox.Show(title + "\n\n" + error, Properties.Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }

            return remoteItem;
        }

        /// <summary>
        /// Share files to the server
        /// </summary>
        /// <param name="fileIdOrUrl"> File ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public void ShareFile(string fileIdOrUrl, IRemoteRequestHost requestHost)
        {
            var item = new RemoteBriefItem(fileIdOrUrl);
            var rawItemId = item.RawItemId;
            // Without a host the dialog has no owner window (IntPtr.Zero).
            var dialog = new MindManagerCloud.UI.ShareFileWindow(rawItemId, DesktopClient, Host?.Locale.UiLanguage ?? c_defaultLang, Host?.HostHWND ?? IntPtr.Zero);
            dialog.ShowDialog();
        }

        /// <summary>
        /// Manage permissions for the given file
        /// </summary>
        /// <param name="fileId"> File Id</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public void ManagePermissions(string fileId, IRemoteRequestHost requestHost)
        {
            ShareFile(fileId, requestHost);
        }

        #endregion

        #region IRemoteFilePlaceEx2

        /// <summary>
        /// Gets file information of the given file
        /// </summary>
        /// <param name="fileIdOrUrl"> File ID or Uri</param>
        /// <param name="requiredFields"> The required fields to obaint from the server</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFile> GetFileInfoAsync(string fileIdOrUrl, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost)
        {
            RemoteFile res = null;
            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    // Cancellation is checked after leaving the caller's context, so a token that
                    // was cancelled during InitAsync stops the call before any request.
                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var item = new RemoteBriefItem(fileIdOrUrl);

                    // Check if the item is a root folder, shared with me folder or personal folder. Not possible to proceed with these folders.
                    if (IsRoot(item) || IsSharedWithMe(item) || IsPersonalFolder(item))
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }

                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "info" },
                        { "type", "meta,permissions" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(item.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                    {
                        var content = await response.Content.ReadAsJObjectAsync();
                        var file = content.ToObject<CloudItemInfo>().Info;
                        var permission = content.ToObject<CloudPermissionInfo>().Info;

                        // Create remote file
                        res = file.ToRemoteItem() as RemoteFile;

                        if (res != null)
                        {
                            // Permissions
                            res.Permissions = permission.ToRemotePermissions();
                            AddOwner(res, permission);
                            AddRootFoldersToPath(res);
                        }
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Gets folder information of the given folder
        /// </summary>
        /// <param name="folderIdOrUrl"> Folder ID or Uri</param>
        /// <param name="requiredFields"> The required fields to obaint from the server</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFolder> GetFolderInfoAsync(string folderIdOrUrl, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost)
        {
            RemoteFolder res = null;
            try
            {
                if (await InitAsync(requestHost))
                {       
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    var item = new RemoteBriefItem(folderIdOrUrl);

                    // Check if the brief item is a root folder
                    if (IsRoot(item))
                    {
                        res = RootFolderInfo;
                    }
                    else if (IsSharedWithMe(item))
                    {
                        // Check if the brief item is the shared with me folder
                        res = SharedWithMeFolderInfo;
                    }
                    else if (IsPersonalFolder(item))
                    {
                        // Check if the brief item is personal folder
                        res = PersonalFolderInfo;
                    }
                    else
                    {
                        RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                        var query = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "info" },
                            { "type", "meta,permissions" },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        var uri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(item.RawItemId)
                            .AddQuery(query).Uri;

                        using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                        {
                            var content = await response.Content.ReadAsJObjectAsync();
                            var folder = content.ToObject<CloudItemInfo>().Info;
                            var permission = content.ToObject<CloudPermissionInfo>().Info;

                            res = folder.ToRemoteItem() as RemoteFolder;
                            if (res != null)
                            {
                                // Permissions
                                res.Permissions = permission.ToRemotePermissions();
                                AddOwner(res, permission);
                                AddRootFoldersToPath(res);
                            }
                        }
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Gets a list of items whitin a given folder
        /// </summary>
        /// <param name="folderIdOrUrl"> Folder ID or Uri</param>
        /// <param name="requiredFields"> The required fields to obaint from the server</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<List<RemoteItem>> GetFolderItemsAsync(string folderIdOrUrl, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost)
        {
            var res = new List<RemoteItem>();

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var brief = new RemoteBriefItem(folderIdOrUrl);
                    // Only the id and name are kept; requiredFields still decides whether
                    // permissions are fetched for each item.
                    res = await GetFolderBriefItemsAsync(new RemoteItem(brief.Id) { Name = brief.Name },
                        requiredFields, null, null, requestHost);
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        public async Task<List<RemoteItem>> ListCCLFolderAsync(string driveId, string itemId, CancellationToken ct)
        {
            // The token is wrapped into a request host so that the shared methods below honour it.
            var requestHost = RemoteRequestHost.CreateHost(ct);
            return await GetFolderItemsAsync(itemId, RemoteItem.EmjFields.Base, requestHost).ConfigureAwait(false);
        }

        public async Task<bool> DownloadCCLFileAsync(string driveId, string itemId, string destLocalPath, CancellationToken ct)
        {
            var requestHost = RemoteRequestHost.CreateHost(ct);
            return await DownloadFileAsync(destLocalPath, itemId, requestHost).ConfigureAwait(false);
        }

        public async Task<string> GetCCLFileETagAsync(string driveId, string itemId, CancellationToken ct)
        {
            var requestHost = RemoteRequestHost.CreateHost(ct);

            var fileInfo = await GetFileInfoAsync(itemId, RemoteItem.EmjFields.Base, requestHost).ConfigureAwait(false);

            // An empty string when the file info is null, so callers never receive null.
            return fileInfo?.CTag ?? String.Empty;
        }


        /// <summary>
        /// Gets a list of brief items whitin a given folder (implementation based on MM Cloud code base)
        /// </summary>
        /// <param name="folder"> The folder to list</param>
        /// <param name="requiredFields"> The required fields to obaint from the server</param>
        /// <param name="filterAction"> A filter action to choose the preferrable items</param>
        /// <param name="processAction"> An action to be used after an item is produced</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<List<RemoteItem>> GetFolderBriefItemsAsync(RemoteItem folder, RemoteItem.EmjFields requiredFields, Func<RemoteBriefItem, bool> filterAction, Action<RemoteItem> processAction, IRemoteRequestHost requestHost)
        {
            var res = new List<RemoteItem>();

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var folders = new List<RemoteItem>();
                    var files = new List<RemoteItem>();
                    var subTasks = new List<RemoteItem>();
                    // Applies the caller's filter; a null filter accepts everything. Accepted
                    // items that are neither files nor folders are left out of the result but
                    // still reach processAction.
                    Action<RemoteItem> additor = item =>
                    {
                        if (filterAction?.Invoke(item) ?? true)
                        {
                            if (item.Type == RemoteBriefItem.EmjType.Folder)
                            {
                                folders.Add(item);
                            }
                            else if (item.Type == RemoteBriefItem.EmjType.File)
                            {
                                files.Add(item);
                            }

                            // When any field beyond Base is requested, processAction is held back
                            // until FillItemInfoAsync has run for the item. Otherwise it is called
                            // at once.
                            if ((requiredFields & ~RemoteItem.EmjFields.Base) != 0)
                            {
                                subTasks.Add(item);
                            }
                            else
                            {
                                processAction?.Invoke(item);
                            }
                        }
                    };

                    IEnumerable<CloudItem> items = null;

                    // check if we list the root folder
                    if (IsRoot(folder))
                    {
                        // no connection to the host? don't do anything
                        if (!InternetUtilities.IsInternetAvailable())
                        {
                            // The message is empty on purpose, so the error shown comes from the
                            // exception type through GetErrorInfo rather than from the text.
                            throw new HttpRequestException(String.Empty);
                        }

                        // add the personal folders
                        additor(PersonalFolderInfo);
                        additor(SharedWithMeFolderInfo);
                    }
                    else
                    {
                        // check if we are listing the personal folder
                        if (IsPersonalFolder(folder))
                        {
                            // Gets the root (own) files list
                            var rootQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "list" },
                                { "type", "own" },
                                { "limit", c_maxItemCount.ToString() },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var rootUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath("/")
                                .AddQuery(rootQuery).Uri;

                            using (var response = await DoGetAsync(rootUri, requestHost, ensureOk: true))
                            {
                                // A response without an Own list gives an empty folder rather than
                                // an error.
                                items = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudListsCollection>().Own?.Children ?? Enumerable.Empty<CloudItem>();
                            }
                        }
                        else if (IsSharedWithMe(folder))
                        {
                            // check if we are listing the shared files
                            // Gets the shared files list
                            var sharedQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "list" },
                                { "type", "shared" },
                                { "limit", c_maxItemCount.ToString() },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var sharedUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath("/")
                                .AddQuery(sharedQuery).Uri;

                            using (var response = await DoGetAsync(sharedUri, requestHost, ensureOk: true))
                            {
                                items = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudListsCollection>().Shared?.Children ?? Enumerable.Empty<CloudItem>();
                            }
                        }
                        else
                        {
                            // List whitin a given folder
                            var subPath = string.Empty;

                            var infoQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "info" },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };
                            var infoUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath(folder.RawItemId)
                                .AddQuery(infoQuery).Uri;
                            using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                            {
                                var folderInfo = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemInfo>().Info;
                                // A folder is addressed by its parent path plus its own name with
                                // a trailing slash. For example, a folder named "Maps" whose Path
                                // is "/Projects/" is listed at "/Projects/Maps/".
                                subPath = UriPath.Combine(folderInfo.Path, new[] { folderInfo.Name, "/" });
                            }

                            var query = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "list" },
                                { "type", "own" },
                                { "limit", c_maxItemCount.ToString() },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var uri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath(subPath)
                                .AddQuery(query).Uri;

                            using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                            {
                                items = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudListsCollection>().Own?.Children ?? Enumerable.Empty<CloudItem>();
                            }
                        }
                    }

                    // Null only for All Files, whose entries were already added above.
                    if (items != null)
                    {
                        items.Select(i => i.ToRemoteItem()).ForEach(i =>
                        {
                            AddOwner(i);
                            // The listed folder is passed as the parent, so a file listed inside
                            // Shared With Me is treated as shared, whatever its Owner says.
                            AddRootFoldersToPath(i, folder);
                            additor(i);
                        });
                    }

                    // Folders come before files; within each group the order is the order in which
                    // the items were accepted.
                    res.AddRange(folders);
                    res.AddRange(files);

                    // Get item's owner and access permission information
                    await ExtremeParallel.Parallel.ForEachAsync(subTasks, MaxConcurrencyCount, RemoteRequestHost.GetCancellationToken(requestHost), async item =>
                    {
                        await FillItemInfoAsync(item, folder, requiredFields, requestHost);
                        processAction?.Invoke(item);

                        // Cancellation is checked after each item, so items already started still
                        // finish and are passed to processAction.
                        RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();
                    });
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Create a folder in the file server
        /// </summary>
        /// <param name="name"> Folder name</param>
        /// <param name="parentIdOrUrl"> Parent folder ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFolder> CreateFolderAsync(string name, string parentIdOrUrl, IRemoteRequestHost requestHost)
        {
            RemoteFolder res = null;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    var cts = RemoteRequestHost.GetCancellationToken(requestHost);
                    cts.ThrowIfCancellationRequested();

                    var path = string.Empty;

                    // Brief item of parent folder
                    var item = new RemoteBriefItem(parentIdOrUrl);

                    // The personal folder is the only virtual folder that can take new items; it
                    // maps to the storage root "/".
                    if (IsRoot(item) || IsSharedWithMe(item))
                    {
                        // Folders cannot be created in "All Files" or in Shared With Me.
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }
                    else
                    {
                        if (IsPersonalFolder(item))
                        {
                            path = "/";
                        }
                        else
                        {
                            var infoQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "info" },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var infoUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath(item.RawItemId)
                                .AddQuery(infoQuery).Uri;

                            using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                            {
                                var info = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemInfo>().Info;
                                // The new folder's parent is addressed by the same rule as in
                                // listing: the parent's Path, then its Name, then a trailing
                                // slash.
                                path = UriPath.Combine(info.Path, new[] { info.Name, "/" });
                            }
                        }

                        var checkQuery = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "check" },
                            { "type", "folder" },
                            { "desiredBaseName", name },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        var checkUri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(path)
                            .AddQuery(checkQuery).Uri;

                        using (var response = await DoGetAsync(checkUri, requestHost, ensureOk: true))
                        {
                            // The server answers with a name it would accept at this path. Any
                            // difference from the requested name, including case, since Equals is
                            // ordinal, is reported as a duplicate, even if the server changed the
                            // name for some other reason.
                            var validName = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemCheckName>().ValidName;

                            // A null ValidName in the response throws NullReferenceException here,
                            // which is logged and flattened like any other failure.
                            if (!validName.Equals(name))
                            {
                                // "_Name already exists. Duplicate _Names are not allowed"
                                throw new RemoteNameConflictException(Properties.Resources.ErrorConflict);
                            }
                        }

                        RemoteItem folder = null;
                        // The trailing slash addresses the new item as a folder; files get no
                        // trailing slash.
                        path = UriPath.Combine(path, new[] { name, "/" });

                        var query = new System.Collections.Specialized.NameValueCollection
                        {
                            { "type", "folder" },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };
                        var uri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(path)
                            .AddQuery(query).Uri;
                        using (var response = await DoPostAsync(uri, null, requestHost, ensureOk: true))
                        {
                            var content = await response.Content.ReadAsJObjectAsync();
                            var createItem = content.ToObject<CloudItem>();
                            // Type is forced to "folder" so that ToRemoteItem builds a folder;
                            // otherwise Id below could carry another type.
                            createItem.Type = "folder";
                            folder = createItem.ToRemoteItem();
                        }

                        // The create response is only used for the new Id; the full folder info,
                        // with permissions and path, is fetched again.
                        res = await GetFolderInfoAsync(folder.Id, RemoteItem.EmjFields.All, requestHost);
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Delete a folder from the file server
        /// </summary>
        /// <param name="itemIdOrUrl"> Folder ID or Uri</param>
        /// <param name="name"> Folder name</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public Task<bool> DeleteFolderAsync(string itemIdOrUrl, string name, IRemoteRequestHost requestHost)
        {
            // Folders and files are deleted through the same storage DELETE.
            return DeleteFileAsync(itemIdOrUrl, name, requestHost);
        }

        /// <summary>
        /// Rename a folder from the file server
        /// </summary>
        /// <param name="itemIdOrUrl"> Folder ID or Uri</param>
        /// <param name="newName"> New folder name</param>
        /// <param name="oldName"> Old folder name</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<bool> RenameFolderAsync(string itemIdOrUrl, string newName, string oldName, IRemoteRequestHost requestHost)
        {
            bool res = false;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var briefItem = new RemoteBriefItem(itemIdOrUrl);

                    // The virtual folders cannot be renamed, uploaded to, or downloaded.
                    if (IsRoot(briefItem) || IsSharedWithMe(briefItem) || IsPersonalFolder(briefItem))
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }

                    var path = string.Empty;

                    // Need to retrieve Path
                    var infoQuery = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "info" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var infoUri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(infoQuery).Uri;

                    using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                    {
                        var content = await response.Content.ReadAsJObjectAsync();
                        // Path is the folder that contains the item, not the item itself (creation
                        // appends Name to Path to address a folder). So the name check below runs
                        // in the parent folder, where the renamed item will live.
                        path = content.ToObject<CloudItemInfo>().Info.Path;
                    }

                    // Verify no conflict exist in this folder or sub-folder
                    var checkQuery = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "check" },
                        { "type", "folder" },
                        { "desiredBaseName", newName },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var checkUri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(path)
                        .AddQuery(checkQuery).Uri;

                    using (var response = await DoGetAsync(checkUri, requestHost, ensureOk: true))
                    {
                        var validName = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemCheckName>().ValidName;

                        if (!validName.Equals(newName))
                        {
                            // "_Name already exists. Duplicate _Names are not allowed"
                            throw new RemoteNameConflictException(Properties.Resources.ErrorConflict);
                        }
                    }

                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "rename" },
                        { "name", newName },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoPutAsync(uri, null, requestHost, ensureOk: true))
                    {
                        // There is no contents inside the response.Content
                        res = (await response.Content.ReadAsJObjectAsync()) != null;
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Create a file in the file server
        /// </summary>
        /// <param name="filePath"> The file path</param>
        /// <param name="folderIdOrUrl"> The folder ID or Uri</param>
        /// <param name="filename"> The file name</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFile> CreateFileAsync(string filePath, string folderIdOrUrl, string filename, IRemoteRequestHost requestHost)
        {
            RemoteFile res = null;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    var cts = RemoteRequestHost.GetCancellationToken(requestHost);
                    cts.ThrowIfCancellationRequested();

                    var path = string.Empty;

                    // Brief item of parent folder
                    var item = new RemoteBriefItem(folderIdOrUrl);

                    // Files can be created only in the personal folder or a real server folder.
                    if (IsRoot(item) || IsSharedWithMe(item))
                    {
                        // Files cannot be created in "All Files" or in Shared With Me.
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }
                    else
                    {
                        if (IsPersonalFolder(item))
                        {
                            path = "/";
                        }
                        else
                        {
                            // Get the path of the parent folder
                            var infoQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "info" },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var infoUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath(item.RawItemId)
                                .AddQuery(infoQuery).Uri;

                            using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                            {
                                var info = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemInfo>().Info;
                                path = UriPath.Combine(info.Path, new[] { info.Name, "/" });
                            }
                        }

                        // Check for name conflict
                        var checkQuery = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "check" },
                            { "type", "file" },
                            { "desiredBaseName", filename },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        var checkUri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(path)
                            .AddQuery(checkQuery).Uri;

                        using (var response = await DoGetAsync(checkUri, requestHost, ensureOk: true))
                        {
                            var validName = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemCheckName>().ValidName;

                            if (!validName.Equals(filename))
                            {
                                // "_Name already exists. Duplicate _Names are not allowed"
                                throw new RemoteNameConflictException(Properties.Resources.ErrorConflict);
                            }
                        }

                        Uri uploadUri = null;
                        RemoteBriefItem fileItem = null;
                        // No trailing slash here, unlike CreateFolderAsync, because the path names
                        // a file. For example, "/Projects/" and "plan.mmap" give
                        // "/Projects/plan.mmap".
                        path = UriPath.Combine(path, new[] { filename });

                        // Create file
                        var query = new System.Collections.Specialized.NameValueCollection
                        {
                            { "type", "file" },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };
                        var uri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(path)
                            .AddQuery(query).Uri;
                        using (var response = await DoPostAsync(uri, null, requestHost, ensureOk: true))
                        {
                            // Gets the presigned URL for file upload
                            var createItem = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemUpload>();
                            // The upload goes to the URL the server returned in the create
                            // response, through the separate file client, so none of the desktop
                            // client's request headers are sent with it.
                            uploadUri = new Uri(createItem.Url);
                            fileItem = createItem.ToRemoteBriefItem();
                        }

                        // Upload the file
                        await DoUploadAsync(uploadUri, filePath, requestHost);

                        // The item is fetched again after the upload, so the returned file carries
                        // the server's current metadata and permissions.
                        res = await GetFileInfoAsync(fileItem.Id, RemoteItem.EmjFields.All, requestHost);
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Upload a file in the file server
        /// </summary>
        /// <param name="path"> The target file</param>
        /// <param name="fileIdOrUrl"> The file ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFile> UploadFileAsync(string path, string fileIdOrUrl, IRemoteRequestHost requestHost)
        {
            RemoteFile res = null;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var briefItem = new RemoteBriefItem(fileIdOrUrl);

                    if (IsRoot(briefItem) || IsSharedWithMe(briefItem) || IsPersonalFolder(briefItem))
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }

                    Uri uploadUri = null;

                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };
                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(query).Uri;
                    using (var response = await DoPutAsync(uri, null, requestHost, ensureOk: true))
                    {
                        // A PUT with no body and no action returns an upload URL for the existing
                        // file; the new content is then sent there, replacing the stored content.
                        uploadUri = new Uri((await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemUpload>().Url);
                    }

                    await DoUploadAsync(uploadUri, path, requestHost);

                    // The info is fetched again after the upload, so the returned file reflects
                    // the new content, such as its CTag.
                    res = await GetFileInfoAsync(briefItem.Id, RemoteItem.EmjFields.All, requestHost);
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Download a file from the server
        /// </summary>
        /// <param name="path"> The target file</param>
        /// <param name="fileIdOrUrl"> The file ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<bool> DownloadFileAsync(string path, string fileIdOrUrl, IRemoteRequestHost requestHost)
        {
            var res = false;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var briefItem = new RemoteBriefItem(fileIdOrUrl);

                    if (IsRoot(briefItem) || IsSharedWithMe(briefItem) || IsPersonalFolder(briefItem))
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }

                    Uri downloadUri = null;

                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };
                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(query).Uri;
                    using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                    {
                        // A GET with no action returns a download URL rather than the file
                        // content; the bytes are then fetched from that URL by DoDownloadAsync.
                        downloadUri = new Uri((await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemDownload>().Url);
                    }

                    await DoDownloadAsync(downloadUri, path, requestHost);
                    res = true;
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Delete a file from the server
        /// </summary>
        /// <param name="itemIdOrUrl"> The file ID or Uri</param>
        /// <param name="name"> The file name</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<bool> DeleteFileAsync(string itemIdOrUrl, string name, IRemoteRequestHost requestHost)
        {
            bool res = false;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var item = new RemoteBriefItem(itemIdOrUrl);
                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(item.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoDeleteAsync(uri, requestHost, ensureOk: true))
                    {
                        // There is no contents inside the response.Content
                        res = (await response.Content.ReadAsJObjectAsync()) != null;
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Rename a file in the server
        /// </summary>
        /// <param name="itemIdOrUrl"> The item ID or Uri</param>
        /// <param name="newName"> The new item name</param>
        /// <param name="oldName"> The old item name</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<bool> RenameFileAsync(string itemIdOrUrl, string newName, string oldName, IRemoteRequestHost requestHost)
        {
            bool res = false;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var briefItem = new RemoteBriefItem(itemIdOrUrl);
                    if (IsRoot(briefItem) || IsSharedWithMe(briefItem) || IsPersonalFolder(briefItem))
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }

                    var path = string.Empty;

                    // Need to retrieve Path
                    var infoQuery = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "info" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var infoUri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(infoQuery).Uri;

                    using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                    {
                        var content = await response.Content.ReadAsJObjectAsync();
                        // As in RenameFolderAsync, Path is the containing folder, so the conflict
                        // check looks among the file's siblings.
                        path = content.ToObject<CloudItemInfo>().Info.Path;
                    }

                    // Verify no conflict exist in this folder or sub-folder
                    var checkQuery = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "check" },
                        { "type", "file" },
                        { "desiredBaseName", newName },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var checkUri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(path)
                        .AddQuery(checkQuery).Uri;

                    using (var response = await DoGetAsync(checkUri, requestHost, ensureOk: true))
                    {
                        var validName = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemCheckName>().ValidName;

                        if (!validName.Equals(newName))
                        {
                            // "_Name already exists. Duplicate _Names are not allowed"
                            throw new RemoteNameConflictException(Properties.Resources.ErrorConflict);
                        }
                    }

                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "rename" },
                        { "name", newName },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoPutAsync(uri, null, requestHost, ensureOk: true))
                    {
                        // There is no contents inside the response.Content
                        res = (await response.Content.ReadAsJObjectAsync()) != null;
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Move a file to a folder in the server
        /// </summary>
        /// <param name="itemId"> The file ID</param>
        /// <param name="itemName"> The file name</param>
        /// <param name="targetFolderIdOrUrl"> The folder ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<bool> MoveToFolderAsync(string itemId, string itemName, string targetFolderIdOrUrl, IRemoteRequestHost requestHost)
        {
            bool res = false;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    var cts = RemoteRequestHost.GetCancellationToken(requestHost);
                    cts.ThrowIfCancellationRequested();

                    // Brief item of file to move
                    var briefItem = new RemoteItem(itemId);
                    // The type comes from the id alone, before any request; folders are refused.
                    if (briefItem.Type == RemoteBriefItem.EmjType.Folder)
                    {
                        throw new InvalidOperationException(Properties.Resources.ErrorInvalidType);
                    }

                    var destinationPath = string.Empty;

                    // Target folder
                    var target = new RemoteBriefItem(targetFolderIdOrUrl);

                    // Files can be moved only into the personal folder or a real server folder.
                    if (IsRoot(target) || IsSharedWithMe(target))
                    {
                        // Files cannot be moved to "All Files" or to Shared With Me.
                        throw new InvalidOperationException(Properties.Resources.ErrorAcessDenied);
                    }
                    else
                    {
                        if (IsPersonalFolder(target))
                        {
                            destinationPath = "/";
                        }
                        else
                        {
                            // Get the path of the parent folder
                            var infoQuery = new System.Collections.Specialized.NameValueCollection
                            {
                                { "action", "info" },
                                { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                            };

                            var infoUri = new UriBuilder(DesktopClient.Url)
                                .AddPath("storage").AddPath(target.RawItemId)
                                .AddQuery(infoQuery).Uri;

                            using (var response = await DoGetAsync(infoUri, requestHost, ensureOk: true))
                            {
                                var info = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemInfo>().Info;
                                // destinationPath always ends with a slash, either "/" for the
                                // personal folder or the target's Path plus Name plus "/". The
                                // server receives it as given.
                                destinationPath = UriPath.Combine(info.Path, new[] { info.Name, "/" });
                            }
                        }

                        // Check for name conflict
                        var checkQuery = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "check" },
                            { "type", "file" },
                            { "desiredBaseName", itemName },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        var checkUri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(destinationPath)
                            .AddQuery(checkQuery).Uri;

                        using (var response = await DoGetAsync(checkUri, requestHost, ensureOk: true))
                        {
                            var validName = (await response.Content.ReadAsJObjectAsync()).ToObject<CloudItemCheckName>().ValidName;

                            if (!validName.Equals(itemName))
                            {
                                // "_Name already exists. Duplicate _Names are not allowed"
                                throw new RemoteNameConflictException(Properties.Resources.ErrorConflict);
                            }
                        }

                        var query = new System.Collections.Specialized.NameValueCollection
                        {
                            { "action", "move" },
                            { "destinationPath", destinationPath },
                            { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                        };

                        var uri = new UriBuilder(DesktopClient.Url)
                            .AddPath("storage").AddPath(briefItem.RawItemId)
                            .AddQuery(query).Uri;

                        using (var response = await DoPutAsync(uri, null, requestHost, ensureOk: true))
                        {
                            // There is no contents inside the response.Content
                            res = (await response.Content.ReadAsJObjectAsync()) != null;
                        }
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Ensures that path names do not include invalid or reserved characters -- not for folders but also includes files.
        /// </summary>
        /// <param name="pathName"> Invalid path name</param>
        /// <param name="isFileName"> Is a file name</param>
        /// <returns> Whether the path name was changed </returns>
        public bool ValidatePathName(ref string pathName, bool isFileName = true)
        {
            var changed = pathName;
            // Trimming alone also counts as a change, because the trimmed text is compared with
            // the original.
            pathName = pathName.Trim();

            // Reserved symbols are replaced along with the system's invalid characters. For
            // example, "plan/v2?.mmap" becomes "plan-v2-.mmap".
            var badChars = (isFileName ? Path.GetInvalidFileNameChars() : Path.GetInvalidPathChars()).Union(c_reservedSymbols);
            foreach (char ch in badChars)
            {
                pathName = pathName.Replace(ch, c_replacementSymbol);
            }

            // The length limit is applied after replacement, and replacement keeps the length, so
            // trimming is the only step that shortens the name.
            pathName = RemoteFileUtils.TrimFilenameLength(pathName);

            return changed != pathName;
        }

        /// <summary>
        /// Shows the copy link introduction, which is being showed before a cloud use link is being placed on the clipboard.
        /// </summary>
        /// <param name="fileId"> Id of the file to possibly open and display to the user</param>
        /// <returns> Values indicating whether a link should be copied or whether the user want to share </returns>
        public CopyLinkIntroductionResult ShowCopyLinkIntroduction(string fileId)
        {
            // No introduction is shown; the link is always copied and sharing is never offered.
            return new CopyLinkIntroductionResult { CopyLink = true, ShareMindManagerCloud = false };
        }


        public Task<bool> LockFileAsync(string fileId, IRemoteRequestHost requestHost)
        {
            return Task.FromResult(false); // Not Supported
        }

        public Task<bool> UnlockFileAsync(string fileId, IRemoteRequestHost requestHost)
        {
            return Task.FromResult(false); // Not Supported
        }

        public Task<RemoteFile> CheckInFileAsync(string fileId, string comment, IRemoteRequestHost requestHost)
        {
            return Task.FromResult<RemoteFile>(null); // Not Supported
        }

        public Task<bool> CheckOutFileAsync(string fileId, IRemoteRequestHost requestHost)
        {
            return Task.FromResult(false); // Not Supported
        }

        public Task<bool> DiscardCheckOutAsync(string fileId, IRemoteRequestHost requestHost)
        {
            return Task.FromResult(false); // Not Supported
        }

        /// <summary>
        /// Built again on every read from the current DesktopClient.Url; an empty string when there
        /// is no client.
        /// </summary>
        public string TokenUri => BuildTokenUri();

        /// <summary>
        /// An empty string when there is no desktop client.
        /// </summary>
        public string RedirectUri => DesktopClient?.BaseUrl ?? string.Empty;

        #endregion

        #region IRemoteFileExCopy

        /// <summary>
        /// Copy a file in the server
        /// </summary>
        /// <param name="itemIdOrUrl"> The file ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<RemoteFile> DuplicateFileAsync(string itemIdOrUrl, IRemoteRequestHost requestHost)
        {
            RemoteFile res = null;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var briefItem = new RemoteBriefItem(itemIdOrUrl);
                    
                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "copy" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(briefItem.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoPostAsync(uri, null, requestHost, ensureOk: true))
                    {
                        // Will not contain new file info, contain parent info, need to create new info object
                        var json = await response.Content.ReadAsJObjectAsync();
                        // An empty JSON object means no copy could be made. The copy returns an
                        // empty-id file instead of null, and no error is raised.
                        briefItem = json.HasValues ? json.ToObject<CloudItemDuplicate>().ToRemoteBriefItem() : null;
                    }

                    // Need to check against null since the Qualifyer _Copy could have had a name collision as well
                    if (briefItem != null)
                    {
                        // The copy response identifies the new item only briefly, so its full info
                        // is fetched by Id.
                        res = await GetFileInfoAsync(briefItem.Id, RemoteItem.EmjFields.All, requestHost);
                    }
                    else
                    {
                        res = new MindManagerCloudFile(string.Empty);
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        #endregion

        #region IMindManagerCloudRemoteFilePlace

        /// <summary>
        /// Gets information about a file shared from MindManager Cloud
        /// </summary>
        /// <param name="itemIdOrUrl"> The item ID or Uri</param>
        /// <param name="requestHost"> Represents an abstraction of a process (or object) that initiates remote operations</param>
        public async Task<CloudShare> GetFileShareInfoAsync(string itemIdOrUrl, IRemoteRequestHost requestHost)
        {
            CloudShare res = null;

            try
            {
                if (await InitAsync(requestHost))
                {
                    // Do not capture the current context so as not to restrict this task to the UI thread
                    await new ExtremeParallel.SynchronizationContextRemover();

                    RemoteRequestHost.GetCancellationToken(requestHost).ThrowIfCancellationRequested();

                    var item = new RemoteBriefItem(itemIdOrUrl);
                    var query = new System.Collections.Specialized.NameValueCollection
                    {
                        { "action", "info" },
                        { "type", "share" },
                        { "lang", Host?.Locale.UiLanguage ?? c_defaultLang }
                    };

                    var uri = new UriBuilder(DesktopClient.Url)
                        .AddPath("storage").AddPath(item.RawItemId)
                        .AddQuery(query).Uri;

                    using (var response = await DoGetAsync(uri, requestHost, ensureOk: true))
                    {
                        var share = (await response.Content.ReadAsJObjectAsync())
                            .ToObject<CloudShareInfo>().Info;
                        res = share;
                    }
                }
            }
            catch (OperationCanceledException e)
            {
                e.ThrowHttpClientTimeoutIfRequired(RemoteRequestHost.GetCancellationToken(requestHost), FlattenException);
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex);
                throw FlattenException(ex);
            }

            return res;
        }

        /// <summary>
        /// Shows the share intro and disabled dialog boxes
        /// </summary>
        /// <returns></returns>
        public ShareIntroductionResult ShowShareIntroduction()
        {
            var introArgs = new ShareIntroductionResult();
            // The window fills introArgs while it is open; the result is read after ShowDialog
            // returns.
            var window = new MindManagerCloud.UI.ShareIntroductionWindow(introArgs, Host?.HostHWND ?? IntPtr.Zero);
            window.ShowDialog();

            return introArgs;
        }

        /// <summary>
        /// Shows a dialog window to the user describing the error of logging in with
        /// an invalid license.
        /// </summary>
        /// <param name="host"> Application host</param>
        public static void ShowShareInvalidLicense(IApplicationHost host)
        {
            // With no host, no dialog is shown at all.
            if (host != null)
            {
                // Standard and enterprise licences get different explanations.
                if (!host.License.IsCloudEnterpriseEdition)
                {
                    var window = new MindManagerCloud.UI.ShareInvalidStandardLicenseWindow(host);
                    window.ShowDialog();
                }
                else
                {
                    var window = new MindManagerCloud.UI.ShareInvalidEnterpriseLicenseWindow(host);
                    window.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Shows a dialog window to the user describing that the file can't be shared.
        /// </summary>
        /// <param name="host"> Application host</param>
        public static void ShowShareDisabled(IApplicationHost host)
        {
            // Unlike the licence dialog, this one is shown even without a host, with no owner
            // window.
            var window = new MindManagerCloud.UI.ShareDisabledWindow(host != null ? host.HostHWND : IntPtr.Zero);
            window.ShowDialog();
        }

        #endregion

        #region Private methods

        internal static bool IsRoot(RemoteBriefItem item)
        {
            // An item with no disk id and an empty id, or the id "0", is All Files.
            return string.IsNullOrEmpty(item.RawDiskId) && (string.IsNullOrEmpty(item.RawItemId) || item.RawItemId.Equals("0"));
        }

        internal static bool IsSharedWithMe(RemoteBriefItem item)
        {
            // Ids "1" and PersonalFolderId match the virtual folders only when there is no disk
            // id.
            return string.IsNullOrEmpty(item.RawDiskId) && item.RawItemId.Equals("1");
        }

        internal static bool IsPersonalFolder(RemoteBriefItem item)
        {
            return string.IsNullOrEmpty(item.RawDiskId) && item.RawItemId.Equals(PersonalFolderId);
        }

        #endregion

        #region IDisposable

        /// <summary>
        /// Only the file client is owned and released here; the desktop client belongs to the host.
        /// </summary>
        public void Dispose()
        {
            m_httpFileClient?.Dispose();
            m_httpFileClient = null;
        }

        #endregion

        public IRemoteErrorInfo GetErrorInfo(object code)
        {
            // Any code or exception is wrapped as is; MindManagerCloudErrorInfo decides the text
            // shown in the error boxes.
            return new MindManagerCloudErrorInfo(code);
        }
    }
}
