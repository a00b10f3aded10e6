using System;
using System.Net;
using System.Windows.Forms;

using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// RestAccessManager is a singleton object that contains the RestClients.
    /// </summary>
    public sealed class RestAccessManager : IDisposable
    {
        #region Public interface

        /// <summary>
        /// The current WildcatClient member for the RestAccessManager
        /// </summary>
        public WildcatClient WildcatClient { get { return _wildcatClient; } }
        
        /// <summary>
        /// The current MftClient member for the RestAccessManager
        /// </summary>
        public MftClient MftClient { get { return _mftClient; } }

        /// <summary>
        /// Get the global RestClients from the RestAccessManager.  This is the public interface.  All other constructors are private.
        /// </summary>
        public static RestAccessManager GetManager()
        {
            return _restAccessManager;
        }

        /// <summary>
        /// Configure the rest queue in the sender
        /// </summary>
        public void ConfigureRestQueue(int batchSize, int interval)
        {
            _requestSender.ConfigureRestQueue(batchSize, interval);
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            // Processing stops before the clients are disposed, so no queued request is sent
            // through a disposed client.
            _requestSender.StopRequestProcessing();

            _mftClient.Dispose();
            _wildcatClient.Dispose();
            _requestSender.Dispose();

            // The synchronization context is disposed last because responses are verified against
            // it until then.
            RestSyncronizationContext.DisposeSynchronizationContext();
        }

        #endregion
        #region Internal interface

        /// <summary>
        /// Send a HTTP request through the request sender
        /// </summary>
        internal bool SendRequest(HttpRequestMessage requestMessage, RestRequest restRequest)
        {
            return _requestSender.Send(requestMessage, restRequest);
        }

        private bool OnResponseReceived(HttpRequestMessage requestMessage)
        {
            return _requestSender.OnResponseReceived(requestMessage);
        }
        #endregion
        #region Private implementation

        /// <summary>
        /// Constructor that creates the two default clients used, one for accessing Wildcat services, one for accessing non-Wildcat services.
        /// </summary>
        private RestAccessManager()
        {
            // Both clients share one sender and one completion handler, so every response passes
            // through SendCompletedCallback.
            _wildcatClient = new WildcatClient(_requestSender, SendCompletedCallback);
            _mftClient = new MftClient(_requestSender, SendCompletedCallback);
        }

        /// <summary>
        /// RestClient's method invoked when HttpClient has completed asynchronous send HTTP request
        /// </summary>
        private void SendCompletedCallback(object sender, SendCompletedEventArgs e)
        {
            // Responses must arrive on the context set up by RestSyncronizationContext.
            RestSyncronizationContext.VerifyCurrentSynchronizationContext();

            LogWriter.LogInfo("REST response received: " + e.Request.Method + " " + e.Request.Uri.AbsoluteUri);

            try
            {
                // The sender is told of the response first, before any early return, so its
                // bookkeeping runs even when the user state or callback is missing.
                OnResponseReceived(e.Request);

                var restRequest = e.UserState as RestRequest;
                if (null == restRequest)
                {
                    LogWriter.LogInternalError("User state object is null");
                    return;
                }

                var restCallback = restRequest.Callback;
                if (null == restCallback)
                {
                    LogWriter.LogInternalError("Callback is null");
                    return;
                }

                restRequest.ResponseReceivedTime = DateTime.Now;
                restRequest.OnResponseProcessingStart();

                // A pending cancellation wins over errors and status codes; the response is not
                // examined.
                if (restCallback.CancellationPending)
                {
                    LogWriter.LogInfo("Processing cancellation request");
                    restCallback.ProcessPendingCancellationRequest();
                    return;
                }

                if (e.Error != null)
                {
                    restRequest.ProcessFailedHttpRequest(e.Error);
                    return;
                }

                var statusCode = HttpStatusCode.OK;
                var httpResponseMessage = e.Response;

                // A missing response or an invalid callback is reported as BadRequest, so it takes
                // the failure path below.
                if (httpResponseMessage == null || !restCallback.IsValid)
                {
                    statusCode = HttpStatusCode.BadRequest;
                }
                else
                {
                    statusCode = httpResponseMessage.StatusCode;
                }

                // Only 200 counts as success; other 2xx codes such as 204 are handled as failures.
                if (statusCode != HttpStatusCode.OK)
                {
                    // Opening URL was not successful
                    restRequest.ProcessFailedHttpRequest(httpResponseMessage, statusCode);
                    return;
                }

                // If reached here, this is the data we expecting to see

                restRequest.ProcessResponse(httpResponseMessage);
            }
            catch (Exception exception)
            {
                // Exceptions from response processing are logged and swallowed so none escapes the
                // completion event.
                LogWriter.LogInternalError(exception.Message);
            }
            finally
            {
                LogWriter.LogInfo("REST response processed");
            }
        }

        /// <summary>
        /// the main RestAccessManager singleton object
        /// </summary>
        private static RestAccessManager _restAccessManager = new RestAccessManager();

        /// <summary>
        /// Client class used for sending requests to Wildcat services
        /// </summary>
        private WildcatClient _wildcatClient;

        /// <summary>
        /// Client class used for sending requests to non-Wildcat services
        /// </summary>
        private MftClient _mftClient;

        /// <summary>
        /// Class used to send all http requests
        /// </summary>
        private RequestSender _requestSender = new RequestSender();

        #endregion
    }
}
