/*
 * Drives one shared client through connecting, sending and reconnecting against the authentication
 * endpoint. Connecting checks the settings, stores the credentials and sets up the HTTP client
 * before a connect request goes out. The base queue manager sends requests and consults the
 * overrides here before queuing, after sending and before each send. A sent connect request
 * suspends sending; on success, sending resumes and requests held for a new session id are
 * released. Failed requests are resent up to a limit: session failures are held and trigger a
 * single reconnect, while timeouts and some server errors return to the input queue.
 */
using System;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient.Extensions;
using Elnerex.Wildcat.RestClient.Wildcat;
using Elnerex.Wildcat.RestClient.Framework;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// A client to communicate with a Wildcat server via the WebAPI
    /// </summary>
    public sealed class WildcatClient : RestClient
    {
        /// <summary>
        /// The client instance
        /// </summary>
        private static readonly WildcatClient _wildcatClient = new WildcatClient();

        /// <summary>
        /// The queue of requests that should be run by a new session id
        /// </summary>
        private readonly RequestQueue _requestsWaitingForNewSessionId = new RequestQueue();

        /// <summary>
        /// These are the credentials from the last connect attempt; Reconnect reuses them for every
        /// automatic re-authentication.
        /// </summary>
        private string _userId;
        private string _password;

        private WildcatClient()
        {
            // This is the default resend limit, assigned to each ordinary request as it is queued;
            // connect and disconnect requests are left as they are.
            MaximumResendAttempts = 5;
        }

        public int MaximumResendAttempts { get; set; }

        public IWildcatClientNotifications WildcatClientNotifications { get; set; }

        /// <summary>
        /// True from the moment a reconnect is queued until its connect request finishes. While it
        /// is set, only connect requests may be sent.
        /// </summary>
        internal bool Reconnecting { get; private set; }

        /// <summary>
        /// Returns the one shared instance; the constructor is private, so no other instance
        /// exists.
        /// </summary>
        public static WildcatClient GetRestClient()
        {
            return _wildcatClient;
        }

        /// <summary>
        /// Indicates if the client is connected to the sever
        /// </summary>
        public bool Connected { get; private set; }

        /// <summary>
        /// Synchronously request a connection to the Wildcat server via the WebAPI.
        /// </summary>
        /// <returns>
        /// A task producing the connection response data, or null if the connection could not be prepared.
        /// </returns>
        /// <param name="userId">
        /// User WildcatClient uses this userId to connect to wildcat server.
        /// </param>
        /// <param name="password">
        /// Password WildcatClient uses this password to connect to wildcat server.
        /// </param>
        /// <param name="settings">
        /// Settings WildcatClient uses for this server connection.
        /// </param>
        public Task<object> Connect(string userId, string password, WildcatConnectionSettings settings)
        {
            // Any exception from preparing the connection or starting the request makes the method
            // return null instead of a task.
            try
            {
                PrepareToConnect(userId, password, settings);
                var request = new WildcatConnectRequest(_userId, _password); 
                return ExecuteRequest(request);
            }
            catch (Exception)
            {

                return null;
            }
        }

        /// <summary>
        /// Asynchronously request a connection to the Wildcat server via the WebAPI.
        /// </summary>
        /// <returns>
        /// True if the connect request was queued.
        /// </returns>
        /// <param name="userId">
        /// User WildcatClient uses this userId to connect to wildcat server.
        /// </param>
        /// <param name="password">
        /// Password WildcatClient uses this password to connect to wildcat server.
        /// </param>
        /// <param name="settings">
        /// Settings WildcatClient uses for this server connection.
        /// </param>
        /// <param name="callbacks">Object representing the callbacks completing this request.</param>
        public bool QueueConnectRequest(string userId, string password, WildcatConnectionSettings settings,
            RestRequestCallbacks callbacks)
        {
            try
            {
                // Both the base queues and the queue of held session-id requests are emptied
                // first, so nothing from an earlier session stays queued.
                ClearRequestQueues();
                _requestsWaitingForNewSessionId.Clear();
                PrepareToConnect(userId, password, settings);
                var request = new WildcatConnectRequest(_userId, _password, callbacks);
                return QueueRequest(request);
            }
            catch (Exception)
            {
                // Invalid settings, a null HTTP client or any other failure while preparing all
                // produce false.
                return false;
            }
        }

        /// <summary>
        /// Synchronously terminates the connection with the Wildcat server via the WebAPI.
        /// </summary>
        /// <returns>
        /// A task for the disconnect request.
        /// </returns>
        public Task<object> Disconnect()
        {
            // Unlike QueueDisconnectRequest, this sends the request whether or not the client is
            // connected.
            var request = new WildcatDisconnectRequest();
            return ExecuteRequest(request);
        }

        public void CloseConnection()
        {
            Terminate();
        }

        /// <summary>
        /// Asynchronously terminates the connection with the Wildcat server via the WebAPI.
        /// </summary>
        /// <returns>
        /// True if the disconnect request was queued.
        /// </returns>
        /// <param name="callbacks">Object representing the callbacks completing this request.</param>
        public bool QueueDisconnectRequest(RestRequestCallbacks callbacks)
        {
            if (!Connected)
            {
                return false;
            }
            var request = new WildcatDisconnectRequest(callbacks);
            return QueueRequest(request);
        }

        /// <summary>
        /// Asynchronously reconnects to the currently connected Wildcat server.
        /// </summary>
        /// <returns>True if a request was queued to reconnect.</returns>
        internal bool Reconnect()
        {
            // Only one reconnect runs at a time. A second call while one is pending returns false
            // and queues nothing.
            if (Reconnecting)
            {
                return false;
            }

            // The flag is set before queuing, so CanSendRequestNow already holds back other
            // requests.
            Reconnecting = true;
            if (WildcatClientNotifications != null)
            {
                WildcatClientNotifications.OnReconnecting();
            }
            new LogRecord().Initialize("Sending reconnect request").LogInfo();
            // This uses the stored credentials. A fresh callbacks object is passed because no
            // outside caller supplied one.
            var request = new WildcatConnectRequest(_userId, _password, new RestRequestCallbacks());
            if (!QueueRequest(request))
            {
                // If the queue refuses the request, the flag is reset so that a later failure can
                // start a new reconnect.
                Reconnecting = false;
                return false;
            }
            return true;
        }

        private void SendRequestsWaitingForNewSessionId()
        {
            // Held requests go straight to the queue manager, and then the held list is emptied.
            foreach (var request in _requestsWaitingForNewSessionId)
            {
                QueueManager.QueueRequest(request);
            }
            _requestsWaitingForNewSessionId.Clear();
        }

        private void PrepareToConnect(string userId, string password, WildcatConnectionSettings settings)
        {
            // Terminate runs first, so the client is disconnected even if the settings then fail
            // the check.
            Terminate();
            if (settings == null || !settings.Verify())
            {
                throw new ArgumentException("Invalid connection settings");
            }

            // Credentials are stored only after the settings pass, so invalid settings leave the
            // previous credentials in place.
            _userId = userId;
            _password = password;
            Initialize(settings.Url);
            if (HttpClient == null)
            {
                throw new NullReferenceException("HttpClient object is null");
            }
            SetCertificate(settings.CertificatePath, settings.CertificatePassword);
            SetHeaders(settings.ProductName, settings.Version, settings.ProductComment, settings.AcceptLanguageString);
        }

        /// <summary>
        /// A request is resent only while its resend count is below its limit. If an exception is
        /// present, only an inner TimeoutException or a WebException that allows resending
        /// qualifies. Without an exception, a session failure qualifies unless the request is
        /// itself a connect or disconnect. Any other failure qualifies only with server code -1 and
        /// an HTTP status other than 403 or 404: -1 with 500 is resent, but -1 with 404 is not.
        /// When the answer is no and a response exists, its request message is disposed.
        /// </summary>
        private static bool ShouldRequestBeResentAfterFailure(RestRequest request, bool isInvalidSessionIdFailure)
        {
            var resend = false;
            var errorInfo = request.RestError;
            if (request.ResendAttempts < request.MaximumResendAttempts)
            {
                if (errorInfo.Exception != null)
                {
                    var innerException = errorInfo.Exception.InnerException;
                    var webException = innerException as System.Net.WebException;
                    if (innerException is TimeoutException || (webException != null && webException.AllowResendingRequests()))
                    {
                        resend = true;
                    }
                }
                else
                {
                    var restErrorCode = errorInfo.RestErrorCode;
                    var httpStatusCode = errorInfo.HttpStatusCode;
                    if (isInvalidSessionIdFailure)
                    {
                        resend = !(request is WildcatConnectRequest || request is WildcatDisconnectRequest);
                    }
                    else if (restErrorCode != null && restErrorCode == -1
                        && httpStatusCode != System.Net.HttpStatusCode.Forbidden && httpStatusCode != System.Net.HttpStatusCode.NotFound)
                    {
                        resend = true;
                    }
                }
            }

            if (!resend && request.Response != null)
            {
                ((IDisposable)request.Response.RequestMessage).Dispose();
            }
            return resend;
        }

        /// <summary>
        /// Connected is cleared before the base shuts down, so it is false on every path that
        /// terminates.
        /// </summary>
        internal override void Terminate()
        {
            Connected = false;
            base.Terminate();
        }

        /// <summary>
        /// Chooses between reporting the failure and resending the request, and posts exactly one
        /// failure callback in either case. On the resend path, retrying tells the caller whether
        /// the request will be tried again.
        /// </summary>
        internal override void ProcessFailedRequest(RestRequestCallbacks callbacks)
        {
            var request = callbacks.RestRequest;
            var errorInfo = request.RestError;
            bool isInvalidSessionIdFailure = IsInvalidSessionIdFailure(errorInfo.HttpStatusCode, errorInfo.RestErrorCode);
            if (!ShouldRequestBeResentAfterFailure(request, isInvalidSessionIdFailure))
            {
                PostCallback((o) => callbacks.OnRequestFailed(errorInfo));
                return;
            }

            var retrying = false;
            // A new error object is built before ClearResponseResults runs, and that object is
            // what the final callback receives.
            var errorClone = new RestRequestError(errorInfo);
            request.ClearResponseResults();
            try
            {
                if (isInvalidSessionIdFailure)
                {
                    new RestRequestLogRecord(request, "Invalid session Id detected for request")
                        .AppendRequestData()
                        .Append("Adding request to the queue of requests waiting for a new session id", true)
                        .LogInfo();
                    // A request that is already held is not added twice; the finally block still
                    // posts its failure, with retrying false.
                    if (_requestsWaitingForNewSessionId.Contains(request))
                    {
                        return;
                    }

                    // The count rises when the request is held rather than when it is resent, so a
                    // request that keeps hitting session failures stops once it reaches its limit.
                    request.ResendAttempts++;
                    _requestsWaitingForNewSessionId.AddItem(request);
                    // One reconnect serves every held request; all of them are released together
                    // when it succeeds.
                    if (!Reconnecting)
                    {
                        Reconnect();
                    }
                    retrying = true;
                    return;
                }

                new RestRequestLogRecord(request, "Adding failed request to input queue").AppendRequestData().LogInfo();
                retrying = QueueManager.QueueRequest(request);
                if (retrying)
                {
                    request.ResendAttempts++;
                }
            }
            finally
            {
                PostCallback((o) => callbacks.OnRequestFailed(errorClone, retrying));
            }
        }

        internal override void OnRequestProsessingEnded(RestRequest request)
        {
            // Requests sent under an earlier session id are ignored, so a late reply cannot change
            // the state of the current session.
            if (request.SessionId != SessionId)
            {
                return;
            }

            base.OnRequestProsessingEnded(request);
            if (request is WildcatDisconnectRequest)
            {
                OnRequestProcessingEnded(request as WildcatDisconnectRequest);
            }
            else
            {
                if (request is WildcatConnectRequest)
                {
                    OnConnectRequestProcessingEnded(request as WildcatConnectRequest);
                }
            }
        }

        internal override void OnBeforeRequestQueued(RestRequest request)
        {
            if (request is WildcatConnectRequest)
            {
                // Sending is resumed for a connect request so it can go out even if an earlier
                // connect left sending suspended.
                QueueManager.ResumeSendingRequests();
            }
            else if (!(request is WildcatDisconnectRequest))
            {
                request.MaximumResendAttempts = MaximumResendAttempts;
            }
            request.ThrottleRequest = true;
        }

        internal override void OnAfterRequestSent(RestRequest request)
        {
            if (request is WildcatConnectRequest)
            {
                // Once a connect is sent, sending stops until its result arrives;
                // OnConnectRequestProcessingEnded resumes it on success.
                QueueManager.SuspendSendingRequests();
            }
        }

        internal override bool CanSendRequestNow(RestRequest request)
        {
            // During a reconnect only connect requests may go out; all others wait until the flag
            // clears.
            if (Reconnecting && !(request is WildcatConnectRequest))
            {
                return false;
            }

            return base.CanSendRequestNow(request);
        }

        private void OnRequestProcessingEnded(WildcatDisconnectRequest request)
        {
            // A finished disconnect drops the held and queued requests whatever its outcome.
            Connected = false;
            ClearRequestQueues();
            _requestsWaitingForNewSessionId.Clear();

            Terminate();
        }

        private void OnConnectRequestProcessingEnded(WildcatConnectRequest request)
        {
            // On success, sending resumes and Reconnecting clears before the held requests are
            // released, so CanSendRequestNow no longer holds them back for the reconnect.
            if (request.IsSuccessful)
            {
                Connected = true;
                QueueManager.ResumeSendingRequests();
                if (Reconnecting)
                {
                    Reconnecting = false;
                    if (WildcatClientNotifications != null)
                    {
                        var result = request.Result as WildcatConnectResponseData;
                        if (result != null)
                            WildcatClientNotifications.OnAuthenticated(result.MjSessionId);
                    }
                }
                SendRequestsWaitingForNewSessionId();
            }
            else
            {
                // A failed first connect sends no notification, while a failed reconnect reports
                // OnFailedToReauthenticate. Held requests stay held in both cases.
                if (Reconnecting && WildcatClientNotifications != null)
                {
                    WildcatClientNotifications.OnFailedToReauthenticate();
                }
                Reconnecting = false;
                Terminate();
            }
        }

        /// <summary>
        /// True when the server code is one of the eight listed authentication or session codes; a
        /// null code matches none of them.
        /// </summary>
        private static bool IsInvalidSessionIdFailure(System.Net.HttpStatusCode? httpStatusCode, int? wildcatStatusCode)
        {
            return wildcatStatusCode == (int)WildcatStatusCode.InvalidAuthentication ||
                   wildcatStatusCode == (int)WildcatStatusCode.AuthenticationInProcess ||
                   wildcatStatusCode == (int)WildcatStatusCode.SessionIdInvalid ||
                   wildcatStatusCode == (int)WildcatStatusCode.SessionTimedOut ||
                   wildcatStatusCode == (int)WildcatStatusCode.MissingAppIdHeader ||
                   wildcatStatusCode == (int)WildcatStatusCode.UnknownApp ||
                   wildcatStatusCode == (int)WildcatStatusCode.CertExpired ||
                   wildcatStatusCode == (int)WildcatStatusCode.MissingUserCertRole;
        }
    }
}
