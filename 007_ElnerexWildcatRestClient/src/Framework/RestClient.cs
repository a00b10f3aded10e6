using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Base of the REST clients. Requests are queued and a timer hands them, a batch per tick, to
    /// the RequestQueueManager, which sends them through the client's HttpClient. Each reply ends
    /// in OnRequestProsessingEnded and then either the request's completion callback or
    /// ProcessFailedRequest, which derived clients override to resend or reconnect.
    /// </summary>
    public abstract class RestClient
    {
        private readonly object _queueLock = new object();
        private Timer _queueTimer;
        private HttpClientHandler _httpClientHandler;
        private SynchronizationContext _callbackContext;

        static RestClient()
        {
            // The REST client's log records go to the client log of Elnerex.IO.
            LogRecord.LogWriter = new LogWriter();
        }

        protected RestClient()
        {
            QueueManager = new RequestQueueManager(CanSendRequestNow, SendRequest);
            QueueInterval = 50;
            BatchSize = 10;
        }

        public HttpClient HttpClient { get; private set; }

        /// <summary>
        /// Stamp of the current client session: new on each Initialize, null once terminated.
        /// </summary>
        public string SessionId { get; private set; }

        public RequestQueueManager QueueManager { get; private set; }

        /// <summary>
        /// Milliseconds between two batches of queued requests.
        /// </summary>
        public int QueueInterval { get; set; }

        /// <summary>
        /// Requests sent at most per batch.
        /// </summary>
        public int BatchSize { get; set; }

        /// <summary>
        /// Starts a session against the service at url (relative request URLs are resolved
        /// against it) and starts sending queued requests.
        /// </summary>
        protected void Initialize(string url)
        {
            Terminate();
            if (!url.EndsWith("/"))
            {
                url += "/";
            }
            _httpClientHandler = new HttpClientHandler { CookieContainer = new CookieContainer(), UseCookies = true };
            HttpClient = new HttpClient(_httpClientHandler) { BaseAddress = new Uri(url) };
            SessionId = Guid.NewGuid().ToString();
            _callbackContext = SynchronizationContext.Current;
            _queueTimer = new Timer(OnQueueTimer, null, QueueInterval, QueueInterval);
        }

        /// <summary>
        /// Adds the PKCS#12 client certificate that every request presents.
        /// </summary>
        protected void SetCertificate(string certificatePath, string certificatePassword)
        {
            _httpClientHandler.ClientCertificateOptions = ClientCertificateOption.Manual;
            _httpClientHandler.ClientCertificates.Add(new X509Certificate2(certificatePath, certificatePassword));
        }

        /// <summary>
        /// User-Agent "product/version (comment)" and Accept-Language of every request.
        /// </summary>
        protected void SetHeaders(string productName, string version, string productComment, string acceptLanguage)
        {
            var headers = HttpClient.DefaultRequestHeaders;
            headers.UserAgent.Add(new ProductInfoHeaderValue(productName, version));
            if (!string.IsNullOrEmpty(productComment))
            {
                headers.UserAgent.Add(new ProductInfoHeaderValue("(" + productComment + ")"));
            }
            headers.AcceptLanguage.ParseAdd(acceptLanguage);
        }

        /// <summary>
        /// Queues a request; false when the client has no session or the request is queued
        /// already.
        /// </summary>
        public bool QueueRequest(RestRequest request)
        {
            lock (_queueLock)
            {
                if (HttpClient == null)
                {
                    return false;
                }
                OnBeforeRequestQueued(request);
                request.SessionId = SessionId;
                return QueueManager.QueueRequest(request);
            }
        }

        /// <summary>
        /// Queues a request; the task gives its result once it has its final outcome, faults when
        /// it fails and is cancelled when it is cancelled.
        /// </summary>
        public Task<object> ExecuteRequest(RestRequest request)
        {
            if (!QueueRequest(request))
            {
                return TaskUtilities.CreateTaskFromException<object>(new InvalidOperationException("The request could not be queued"));
            }
            return request.Completion;
        }

        public void ClearRequestQueues()
        {
            lock (_queueLock)
            {
                QueueManager.ClearQueues();
            }
        }

        /// <summary>
        /// Ends the session: stops sending, drops queued requests and closes the HttpClient.
        /// </summary>
        internal virtual void Terminate()
        {
            lock (_queueLock)
            {
                if (_queueTimer != null)
                {
                    _queueTimer.Dispose();
                    _queueTimer = null;
                }
                QueueManager.ClearQueues();
                QueueManager.ResumeSendingRequests();
                if (HttpClient != null)
                {
                    HttpClient.Dispose();
                    HttpClient = null;
                }
                _httpClientHandler = null;
                SessionId = null;
            }
        }

        internal void PostCallback(Action<object> callback)
        {
            var context = _callbackContext;
            if (context != null)
            {
                context.Post(new SendOrPostCallback(callback), null);
            }
            else
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(callback));
            }
        }

        /// <summary>
        /// A request failed for good: its callbacks hear of the error.
        /// </summary>
        internal virtual void ProcessFailedRequest(RestRequestCallbacks callbacks)
        {
            var errorInfo = callbacks.RestRequest.RestError;
            PostCallback((o) => callbacks.OnRequestFailed(errorInfo));
        }

        internal virtual void OnRequestProsessingEnded(RestRequest request)
        {
            new RestRequestLogRecord(request, "Request processing ended").AppendRequestData()
                .Append("successful", (object)request.IsSuccessful).LogDebugData();
        }

        internal virtual void OnBeforeRequestQueued(RestRequest request)
        {
        }

        internal virtual void OnAfterRequestSent(RestRequest request)
        {
        }

        internal virtual bool CanSendRequestNow(RestRequest request)
        {
            // A connect that is on its way suspends sending; the rest of its batch waits too.
            return HttpClient != null && !QueueManager.SendingSuspended;
        }

        private void OnQueueTimer(object state)
        {
            if (!Monitor.TryEnter(_queueLock))
            {
                return;
            }
            try
            {
                if (HttpClient != null)
                {
                    QueueManager.SendNextBatch(BatchSize);
                }
            }
            finally
            {
                Monitor.Exit(_queueLock);
            }
        }

        /// <summary>
        /// Called by the queue manager (under the queue lock) for each request it sends.
        /// </summary>
        private Task<object> SendRequest(RestRequest request)
        {
            if (request.ThrottleRequest)
            {
                QueueManager.LastThrottledRequestSent = DateTime.Now;
            }
            var httpClient = HttpClient;
            var task = Task.Run(() => SendRequestAsync(request, httpClient));
            OnAfterRequestSent(request);
            return task;
        }

        private async Task<object> SendRequestAsync(RestRequest request, HttpClient httpClient)
        {
            try
            {
                var message = new HttpRequestMessage(request.HttpMethod, request.Url) { Content = request.GetContent() };
                var logRecord = new RestRequestLogRecord(request, "Sending request").AppendRequestData();
                if (request.AllowContentLogging && message.Content is StringContent)
                {
                    logRecord.Append("content", await message.Content.ReadAsStringAsync().ConfigureAwait(false));
                }
                logRecord.LogInfo();

                request.Response = await httpClient.SendAsync(message).ConfigureAwait(false);
                var statusCode = request.Response.StatusCode;
                if (statusCode == HttpStatusCode.OK)
                {
                    request.Result = await request.ReadResponseAsync().ConfigureAwait(false);
                    request.IsSuccessful = true;
                }
                else
                {
                    request.RestError = new RestRequestError(null, statusCode,
                        RestRequestError.GetWildcatStatusCode(request.Response), request.Response.ReasonPhrase);
                }
            }
            catch (Exception exception)
            {
                request.IsSuccessful = false;
                request.RestError = new RestRequestError(exception, null, null);
            }

            lock (_queueLock)
            {
                OnRequestProcessed(request);
            }
            return request.Result;
        }

        private void OnRequestProcessed(RestRequest request)
        {
            QueueManager.RemoveRequest(request);
            var logRecord = new RestRequestLogRecord(request, "Reply processed").AppendRequestData();
            if (request.RestError != null)
            {
                logRecord.Append("httpStatusCode", request.RestError.HttpStatusCode)
                         .Append("restErrorCode", request.RestError.RestErrorCode)
                         .Append("error", request.RestError.ErrorMessage);
            }
            logRecord.LogInfo();

            OnRequestProsessingEnded(request);

            var callbacks = request.Callbacks;
            if (callbacks.CancellationRequested)
            {
                request.CancelRequest();
                return;
            }

            if (request.IsSuccessful)
            {
                var result = request.Result;
                PostCallback((o) => callbacks.OnRequestComplete(result));
                request.SetCompleted();
                return;
            }

            ProcessFailedRequest(callbacks);
            // A request that is sent again has its error cleared; it completes on a later reply.
            if (request.RestError != null)
            {
                request.SetFailed();
            }
        }
    }
}
