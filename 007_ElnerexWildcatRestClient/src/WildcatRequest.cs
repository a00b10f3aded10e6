/*
 * Base class for Wildcat requests, bound to the client returned by WildcatClient.GetRestClient.
 * When a request fails, it decides whether to queue the request for resending, park it until a new
 * session id arrives, or end processing as failed. In every case the callback receives
 * OnRequestFailed with a flag saying whether the request was queued, so the caller can tell
 * whether more will follow.
 */
using System;
using System.Globalization;
using Microsoft.Http;
using Elnerex.MindManager.MffCore;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatRequest : RestRequest
    {
        #region Public properties

        /// <summary>
        /// Defaults to the client's value at construction time and can be changed per request
        /// before it fails.
        /// </summary>
        public int MaximumResendAttempts { get; set; }

        #endregion

        protected WildcatRequest(RestRequestCallback callback)
            : base(callback)
        {
            MaximumResendAttempts = WildcatClient.MaximumResendAttempts;
        }

        /// <summary>
        /// GetRestClient is called on every access, so the client is looked up afresh each time.
        /// </summary>
        protected WildcatClient WildcatClient { get { return WildcatClient.GetRestClient(); } }

        protected override RestClient RestClient
        {
            get
            {
                return WildcatClient;
            }
        }

        /// <summary>
        /// Queues the request for resending only while ResendAttempts is below the maximum and the
        /// inner exception is a timeout or a web exception that allows resending; for example, with
        /// a maximum of 3 and 3 attempts made, the request fails.
        /// </summary>
        internal override void ProcessFailedHttpRequest(Exception error)
        {
            // The inner exception is what gets inspected, and it must not be null, because GetType
            // is called on it when it is not a web exception.
            var exception = error.InnerException;
            var webException = exception as System.Net.WebException;
            var webExceptionData = webException != null ? string.Format("Web Exception status = {0}, Error message = {1}", webException.Status, error.Message) : string.Format("Exception type = {0}, Error message = {1}", exception.GetType(), error.Message);

            LogWriter.LogInfo("Started processing server response exception, " + webExceptionData);

            var requestAddedToQueue = false;

            var timeoutException = exception as TimeoutException;
            
            if (ResendAttempts < MaximumResendAttempts)
            {
                if (timeoutException != null || (webException != null && webException.AllowResendingRequests()))
                {
                    LogWriter.LogInfo("Adding failed request to resender queue");
                    WildcatClient.AddRequestToResenderQueue(this);
                    requestAddedToQueue = true;
                }
            }

            // Processing ends as failed only when the request was not queued.
            if (!requestAddedToQueue)
            {
                OnResponseProcessingFailed();
            }

            Callback.OnRequestFailed(exception, requestAddedToQueue);

            LogWriter.LogInfo("Finished processing server response exception");
        }

        /// <summary>
        /// An invalid session always parks the request and reconnects, whatever the attempt count.
        /// Otherwise the request is resent only while attempts remain and the Wildcat status code
        /// is -1; any other code fails.
        /// </summary>
        internal override void ProcessFailedHttpRequest(HttpResponseMessage response, System.Net.HttpStatusCode httpStatusCode)
        {
            var wildcatStatusCode = RestRequestError.GetWildcatStatusCode(response);
            var processStartMessage = string.Format(CultureInfo.InvariantCulture, "Started processing failed http request, httpStatusCode={0}, wildcatStatusCode = {1}", httpStatusCode.ToString(), wildcatStatusCode.ToString());
            
            LogWriter.LogInfo(processStartMessage);

            var requestAddedToQueue = false;

            // The request is queued before Reconnect is called.
            if(WildcatClient.IsInvalidSessionIdFailure(httpStatusCode, wildcatStatusCode))
            {
                LogWriter.LogInfo("Adding failed request to the queue of requests waiting for a new session id");
                requestAddedToQueue = true;
                WildcatClient.AddRequestWaitingForNewSessionId(this);
                WildcatClient.Reconnect();
            }
            else if (ResendAttempts < MaximumResendAttempts && wildcatStatusCode == -1)
            {
                LogWriter.LogInfo("Adding failed request to resender queue");
                requestAddedToQueue = true;
                WildcatClient.AddRequestToResenderQueue(this);
            }
            else
            {
                OnResponseProcessingFailed();
            }

            Callback.OnRequestFailed(httpStatusCode, wildcatStatusCode, requestAddedToQueue);
            
            LogWriter.LogInfo("Finished processing failed http request");
        }

        private bool ResendRequest()
        {
            var resent = false;

            if (ResendAttempts <= MaximumResendAttempts)
            {
                resent = Resend();
            }

            return resent;
        }
    }

}
