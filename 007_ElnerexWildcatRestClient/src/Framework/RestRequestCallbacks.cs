namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Completion callbacks of one request. The client calls them through its PostCallback, so
    /// they run on the synchronization context that was current when the client was initialized
    /// (or on a pool thread). Derive and override the On* methods to receive the outcome.
    /// </summary>
    public class RestRequestCallbacks
    {
        /// <summary>
        /// The request these callbacks belong to; set when the request is created.
        /// </summary>
        public RestRequest RestRequest { get; internal set; }

        /// <summary>
        /// Set by CancelRequest; the queue drops the request before it is sent, and a reply that
        /// arrives afterwards is not examined.
        /// </summary>
        public bool CancellationRequested { get; private set; }

        public void CancelRequest()
        {
            CancellationRequested = true;
        }

        /// <summary>
        /// The request succeeded; result is what the request made of the reply (null for requests
        /// without a result).
        /// </summary>
        public virtual void OnRequestComplete(object result)
        {
        }

        /// <summary>
        /// The request failed. With retrying true it was queued again (or parked until a new
        /// session), and a later callback tells its final outcome.
        /// </summary>
        public virtual void OnRequestFailed(IRestRequestError errorInfo, bool retrying)
        {
        }

        public virtual void OnRequestCancelled()
        {
        }

        internal void OnRequestFailed(IRestRequestError errorInfo)
        {
            OnRequestFailed(errorInfo, false);
        }
    }
}
