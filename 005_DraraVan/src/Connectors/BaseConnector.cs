/*
 * Holds the state and helpers that every SharePoint connector builds on. A call starts with
 * initializeCallStates, which sets Success true, and when its answer can't be read it ends with
 * failCall, which records the message and clears IsAuthorized on a 401. Asynchronous service calls
 * are tracked in a per-instance list of AsyncOperation entries, and ResolveUserState maps a
 * service's user state back to one of them. Credentials, proxy credentials and cookie containers
 * live in static, process-wide dictionaries keyed by Uri string. find picks the longest key that
 * starts the asked Uri, so setAuthentication and generateProxy reuse a parent site's login for its
 * sub-sites. The static helpers at the end read a failed request's status code and its forms
 * sign-in headers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using System.Web.Services.Protocols;

using DraraVan.Utilities;

namespace DraraVan.Connectors
{
    /// <summary>
    /// What every SharePoint object of this library shares: its Uri and names, the state of the last call
    /// (Success, Message, IsAuthorized, ...), and, for the whole process, the credentials and cookies that the
    /// logins produced, which every later call to the same site (or below it) sends along.
    /// </summary>
    public class BaseConnector
    {
        /// <summary>Raised when an asynchronous call ends; the sender is the object whose state tells the outcome.</summary>
        public delegate void DraraVanSharePointCallback(object sender);

        /// <summary>
        /// Only stored and returned through LoginType here; subclasses pass it to the base
        /// constructor, as List does.
        /// </summary>
        public enum LoginTypes
        {
            WindowsAuthentication,
            SharePointForms,
            Claims
        }

        /// <summary>
        /// ErrorCode is reset to None at the start of each call by initializeCallStates.
        /// </summary>
        public enum ErrorCodes
        {
            None,
            MaximumLoginAttempts
        }

        /// <summary>
        /// Service paths relative to a site; they are appended to mUri's text, so mUri must end in
        /// "/".
        /// </summary>
        protected const string cWSSListsASMX = "_vti_bin/Lists.asmx";
        protected const string cWSSUserGroupASMX = "_vti_bin/UserGroup.asmx";
        /// <summary>
        /// Attribute names of SharePoint entries; List reads a list's title and description with
        /// cTitle and cDescription.
        /// </summary>
        protected const string cTitle = "Title";
        protected const string cDescription = "Description";
        protected const string cUrl = "Url";
        /// <summary>
        /// Message given to a call that ends with Success still true.
        /// </summary>
        protected const string cDone = "Done";

        // the headers by which a 401 answer names the browser sign-in page, where it returns, and the window size
        private const string cFormsAuthRequired = "X-FORMS_BASED_AUTH_REQUIRED";
        /// <summary>
        /// Read by GetAuthorizationUrl, GetAuthorizationReturnUrl and GetDimensions.
        /// </summary>
        private const string cFormsAuthReturnUrl = "X-FORMS_BASED_AUTH_RETURN_URL";
        private const string cFormsAuthDialogSize = "X-FORMS_BASED_AUTH_DIALOG_SIZE";

        /// <summary>True until a proxy answers 407; ProxyLogin sets it again.</summary>
        protected static bool sIsProxyAuthorized = true;

        // keyed by Uri string; a lookup takes the longest key that starts the asked Uri, so a sub-site uses its parent's
        private static readonly Dictionary<string, NetworkCredential> sCredentials = new Dictionary<string, NetworkCredential>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Same lookup rule as sCredentials, but keyed by the proxy's own Uri; generateProxy asks
        /// with the address the default proxy picks for mUri.
        /// </summary>
        private static readonly Dictionary<string, NetworkCredential> sProxyCredentials = new Dictionary<string, NetworkCredential>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Cookie containers left by logins, shared by every connector whose Uri starts with the
        /// key; keys compare ordinally, ignoring case, like find's StartsWith.
        /// </summary>
        private static readonly Dictionary<string, CookieContainer> sCookieContainers = new Dictionary<string, CookieContainer>(StringComparer.OrdinalIgnoreCase);

        protected Uri mUri;
        protected string mDisplayName = "";
        protected string mPersistentContainerDisplayName;
        protected string mDescription = "";
        /// <summary>
        /// Starts true, so an object that has made no call yet reads as successful.
        /// </summary>
        protected bool mSuccess = true;
        protected bool mIsLoggedIn;
        /// <summary>
        /// failCall sets this false when the wrapped error is a 401.
        /// </summary>
        protected bool mIsAuthorized;
        protected bool mCancelled;
        protected LoginTypes mLoginType;
        protected HttpStatusCode mHttpStatusCode;
        protected IActivityReporter mActivityReporter;
        /// <summary>
        /// Set by List when a schema answer has been read.
        /// </summary>
        protected DateTime _lastGetDateTime;

        /// <summary>
        /// Operations this instance started and has not yet completed; every access locks the list
        /// itself.
        /// </summary>
        private readonly List<AsyncOperation> mAsyncOperations = new List<AsyncOperation>();

        public BaseConnector(IActivityReporter activityReporter, Uri uri)
        {
            // This constructor leaves mLoginType at its default, WindowsAuthentication.
            mActivityReporter = activityReporter;
            mUri = uri;
        }

        public BaseConnector(IActivityReporter activityReporter, LoginTypes loginType, Uri uri) : this(activityReporter, uri)
        {
            mLoginType = loginType;
        }

        /// <summary>
        /// Changing Uri changes which stored credentials and cookies setAuthentication finds.
        /// </summary>
        public virtual Uri Uri
        {
            get { return mUri; }
            set { mUri = value; }
        }
        public virtual Uri DisplayUri { get { return mUri; } }
        public string DisplayName { get { return mDisplayName; } }
        public string Description { get { return mDescription; } }
        public BaseConnector Container { get; set; }
        public IActivityReporter ActivityReporter
        {
            get { return mActivityReporter; }
            set { mActivityReporter = value; }
        }

        /// <summary>
        /// Set to the call's name when it starts, to the error text on failure, and to cDone on
        /// success.
        /// </summary>
        public string Message { get; set; }
        public ErrorCodes ErrorCode { get; set; }
        public bool Success { get { return mSuccess; } }
        public bool IsLoggedIn { get { return mIsLoggedIn; } }
        public bool IsAuthorized { get { return mIsAuthorized; } }
        public bool Cancelled { get { return mCancelled; } }
        public HttpStatusCode HttpStatusCode { get { return mHttpStatusCode; } }
        public LoginTypes LoginType
        {
            get { return mLoginType; }
            set { mLoginType = value; }
        }

        /// <summary>Readies the state for a new call: it succeeds unless its answer says otherwise.</summary>
        protected void initializeCallStates()
        {
            // Message and IsAuthorized are left untouched; callers set Message before calling
            // this.
            mSuccess = true;
            mCancelled = false;
            ErrorCode = ErrorCodes.None;
            mHttpStatusCode = HttpStatusCode.OK;
        }

        /// <summary>Ends a call whose answer could not be read: its message is kept, and a 401 marks the connector not authorized.</summary>
        protected void failCall(Exception ex)
        {
            mSuccess = false;
            // Reading a failed async result rethrows the error wrapped, so the inner WebException
            // carries the HTTP answer; for example, a wrapped 401 sets Message to the web error's
            // text and IsAuthorized to false.
            if (ex.InnerException is WebException)
            {
                Message = ex.InnerException.Message;
                Logger.LogException(ex.InnerException);
                if (IsNotAuthorizedException(ex.InnerException as WebException))
                {
                    mIsAuthorized = false;
                }
            }
            else
            {
                // Any other exception keeps its own message and is logged with the connector's
                // Uri.
                Message = ex.Message;
                Logger.LogException(mUri, ex);
            }
        }

        #region asynchronous operations

        protected object getSiteAsyncID()
        {
            // A fresh Guid for each call gives the service's *Async method a unique user state, so
            // calls in flight at the same time never share one.
            return Guid.NewGuid();
        }

        protected void AddAsyncOperation(AsyncOperation op)
        {
            lock (mAsyncOperations)
                mAsyncOperations.Add(op);
        }

        protected void RemoveAsyncOperation(AsyncOperation op)
        {
            // null is ignored, so a caller can pass on a ResolveUserState lookup that found
            // nothing.
            if (op == null)
                return;
            lock (mAsyncOperations)
                mAsyncOperations.Remove(op);
            // OperationCompleted runs after the removal and outside the lock; the operation must
            // not be used after it.
            op.OperationCompleted();
        }

        /// <summary>
        /// The user state of a service call is either the operation itself or what the operation was made
        /// for (its Authorization); both give the registered operation.
        /// </summary>
        protected AsyncOperation ResolveUserState(object userState)
        {
            if (userState is AsyncOperation)
                return (AsyncOperation)userState;
            // Find compares states by reference and returns null on a miss.
            lock (mAsyncOperations)
                return mAsyncOperations.Find(o => o.UserSuppliedState == userState);
        }

        protected Authorization getAuthorization(AsyncOperation op)
        {
            // null when there is no operation or its state is not an Authorization.
            return (op == null) ? null : op.UserSuppliedState as Authorization;
        }

        #endregion

        #region credentials, cookies, proxy

        private static T find<T>(Dictionary<string, T> store, Uri uri) where T : class
        {
            if (uri == null)
                return null;
            string s = uri.ToString();
            string best = null;
            // The scan and the read happen under the same lock that the writers take on the store.
            lock (store)
            {
                foreach (string key in store.Keys)
                {
                    if (s.StartsWith(key, StringComparison.OrdinalIgnoreCase) && (best == null || key.Length > best.Length))
                        best = key;
                }
                return (best == null) ? null : store[best];
            }
        }

        /// <summary>Sends the credentials (else the Windows user's own) and cookies kept for this site.</summary>
        protected void setAuthentication(HttpWebClientProtocol service)
        {
            // Falls back to DefaultCredentials, the process user's Windows login, when no stored
            // key starts mUri.
            NetworkCredential credential = find(sCredentials, mUri);
            service.Credentials = (credential != null) ? credential : CredentialCache.DefaultCredentials;
            // PreAuthenticate sends the credentials on later requests without waiting for a 401
            // challenge.
            service.PreAuthenticate = true;
            CookieContainer cookies = GetCookieContainer(mUri);
            // When no stored container matches, the service keeps its own.
            if (cookies != null)
                service.CookieContainer = cookies;
        }

        protected IWebProxy generateProxy()
        {
            IWebProxy proxy = WebRequest.DefaultWebProxy;
            if (proxy != null && mUri != null)
            {
                // GetProxy gives the address used for this site, the key under which
                // createTemporaryProxyCredentials stores a proxy login.
                NetworkCredential credential = find(sProxyCredentials, proxy.GetProxy(mUri));
                if (credential != null)
                    proxy.Credentials = credential;
            }
            return proxy;
        }

        /// <summary>Keeps a user's credentials for this run; an empty user name keeps none (the Windows user's own are sent).</summary>
        protected static void createTemporaryCredentials(Uri uri, string username, string password, string domain)
        {
            // An empty user name stores nothing; an existing entry for the same Uri string is
            // replaced.
            if (uri == null || String.IsNullOrEmpty(username))
                return;
            lock (sCredentials)
                sCredentials[uri.ToString()] = new NetworkCredential(username, password, domain);
        }

        protected static void createTemporaryProxyCredentials(Uri proxyUri, string username, string password, string domain)
        {
            // Unlike createTemporaryCredentials, this also stores an empty user name.
            if (proxyUri == null)
                return;
            lock (sProxyCredentials)
                sProxyCredentials[proxyUri.ToString()] = new NetworkCredential(username, password, domain);
        }

        public static bool HasCredentials(Uri uri)
        {
            // Uses the prefix lookup, so it is also true for a sub-site of a Uri that has stored
            // credentials.
            return find(sCredentials, uri) != null;
        }

        public static bool HasCookieContainer(Uri uri)
        {
            return GetCookieContainer(uri) != null;
        }

        public static CookieContainer GetCookieContainer(Uri uri)
        {
            return find(sCookieContainers, uri);
        }

        public static void AddCookieContainer(Uri uri, CookieContainer cookieContainer)
        {
            // Stored under the exact Uri string; uri must not be null, because ToString is called
            // on it.
            lock (sCookieContainers)
                sCookieContainers[uri.ToString()] = cookieContainer;
        }

        public static void RemoveCookieContainer(Uri uri)
        {
            // Removes only the exact key; a parent's container still matches its sub-sites
            // afterwards.
            lock (sCookieContainers)
                sCookieContainers.Remove(uri.ToString());
        }

        #endregion

        #region answers of failed requests

        public static HttpStatusCode GetHttpStatusCode(WebException webEx)
        {
            // Returns 0 when there is no exception or no HTTP response, e.g. a failed name lookup
            // has no Response.
            HttpWebResponse response = (webEx == null) ? null : webEx.Response as HttpWebResponse;
            return (response == null) ? 0 : response.StatusCode;
        }

        public static bool IsNotAuthorizedException(WebException webEx)
        {
            return GetHttpStatusCode(webEx) == HttpStatusCode.Unauthorized;
        }

        public static bool IsProxyNotAuthorizedException(WebException webEx)
        {
            return GetHttpStatusCode(webEx) == HttpStatusCode.ProxyAuthenticationRequired;
        }

        private static string getHeader(WebException webEx, string name)
        {
            // The headers collection gives null for a header the answer lacks.
            return (webEx == null || webEx.Response == null) ? null : webEx.Response.Headers[name];
        }

        public static Uri GetAuthorizationUrl(WebException webEx)
        {
            string url = getHeader(webEx, cFormsAuthRequired);
            // The header must hold an absolute Uri; a relative or malformed value makes the Uri
            // constructor throw.
            return String.IsNullOrEmpty(url) ? null : new Uri(url);
        }

        public static Uri GetAuthorizationReturnUrl(WebException webEx)
        {
            string url = getHeader(webEx, cFormsAuthReturnUrl);
            return String.IsNullOrEmpty(url) ? null : new Uri(url);
        }

        public static Size GetDimensions(WebException webEx)
        {
            string size = getHeader(webEx, cFormsAuthDialogSize);
            // null when the header is absent or empty; otherwise the header text is passed to Size
            // as it is.
            return String.IsNullOrEmpty(size) ? null : new Size(size);
        }

        #endregion
    }
}
