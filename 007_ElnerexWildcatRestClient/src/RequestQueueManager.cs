using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Keyed by the request itself, so membership follows the request's equality. AddItem returns
    /// false for null or duplicates, where Add would throw on a duplicate key.
    /// </summary>
    internal class RequestQueue : KeyedCollection<RestRequest, RestRequest>
    {
		public bool AddItem(RestRequest request)
		{
			if (request == null)
				return false;

			if (this.Contains(request))
				return false;

			Add(request);
			return true;
		}

		protected override RestRequest GetKeyForItem(RestRequest request)
		{
			return request;
		}
    }

    public class RequestQueueManager
    {
        public int PendingRequestCount { get { return _pendingRequests.Count; } }
        public int SentRequestCount { get { return _sentRequests.Count; } }

        /// <summary>
        /// In milliseconds, measured from LastThrottledRequestSent.
        /// </summary>
        public int ThrottlingDelay { get; set; }

        public DateTime? LastThrottledRequestSent { get; set; }

        private readonly RequestQueue _pendingRequests = new RequestQueue();
        private readonly RequestQueue _sentRequests = new RequestQueue();

        private readonly Func<RestRequest, bool> _CanSendRequestNowDelegate;
        private readonly Func<RestRequest, Task<object>> _SendRequestDelegate;

        internal RequestQueueManager(
            Func<RestRequest, bool> CanSendRequestNowDelegate,
            Func<RestRequest, Task<object>> SendRequestDelegate)
        {
            _CanSendRequestNowDelegate = CanSendRequestNowDelegate;
            _SendRequestDelegate = SendRequestDelegate;
        }

        #region Public methods
		public void ClearQueues()
		{
			_sentRequests.Clear();
			_pendingRequests.Clear();
		}

		public bool QueueRequest(RestRequest request)
		{
			// Already sent and haven't heard back
			if (_sentRequests.Contains(request))
				return false;

			// Add to the pending requests if haven't already been queued
			return _pendingRequests.AddItem(request);
		}

		/// <summary>
		/// Returns true if the request was found in either queue.
		/// </summary>
		public bool RemoveRequest(RestRequest request)
		{
			var removed = _sentRequests.Remove(request);
			if (!removed)
				removed = _pendingRequests.Remove(request);

			return removed;
		}
		#endregion
        #region Internal methods
		/// <summary>
		/// Suspends the retrieval and sending of all requests to and from the server
		/// </summary>
		internal void SuspendSendingRequests()
		{
			// Only makes SendNextBatch return 0; QueueRequest still accepts requests, and they
			// stay pending until resumed.
			_suspendAllRequests = true;
		}

		/// <summary>
		/// Resume sending requests.  If any requests are currently in the queue, they will be sent
		/// </summary>
		internal void ResumeSendingRequests()
		{
			_suspendAllRequests = false;
		}

		private bool _suspendAllRequests;

		internal bool SendingSuspended
		{
			get { return _suspendAllRequests; }
		}

		/// <summary>
		/// Sends the next batch of requests
		/// </summary>
		/// <param name="batchSize">Number of requests to send</param>
		/// <returns>Number of requests actually sent</returns>
		internal int SendNextBatch(int batchSize)
		{
			// Not doing anything right now.
			if (_suspendAllRequests)
				return 0;

			int numberOfRequestsSent = 0;

			// Removals are applied after the loop, because removing from _pendingRequests while
			// enumerating it would invalidate the enumerator.
			List<RestRequest> toRemoveFromQueue = new List<RestRequest>();

            try
            {
                foreach (var currentRequest in _pendingRequests)
                {
                    // Only sent requests count toward batchSize, so a batchSize of 0 or less sends
                    // nothing.
                    if (numberOfRequestsSent >= batchSize)
                        break;

                    // Check if the user has cancelled this request
                    if (currentRequest.Callbacks.CancellationRequested)
                    {
                        currentRequest.CancelRequest();
                        toRemoveFromQueue.Add(currentRequest);
                        continue;
                    }

                    // Check if we need to throttle this request
                    if (currentRequest.ThrottleRequest)
                    {
                        // With no previous throttled send recorded, a throttled request is not
                        // delayed. With ThrottlingDelay 500 and the last send 300 ms ago, it stays
                        // pending for a later batch.
                        if (LastThrottledRequestSent != null)
                        {
                            DateTime now = DateTime.Now;
                            TimeSpan elapsed = now.Subtract(LastThrottledRequestSent.Value);
                            if (elapsed.TotalMilliseconds < ThrottlingDelay)
                                continue;
                        }
                    }

                    // Will only return true if its coast is clear for the current request
                    if (_CanSendRequestNowDelegate.Invoke(currentRequest))
                    {
                        // While in _sentRequests, QueueRequest refuses this request until
                        // RemoveRequest drops it.
                        _sentRequests.AddItem(currentRequest);
                        // The returned task is not awaited; this only starts the send.
                        _SendRequestDelegate.Invoke(currentRequest);

                        toRemoveFromQueue.Add(currentRequest);

                        numberOfRequestsSent++;
                    }
                }
            }
            catch (Exception)
            {
                // Currently we've been having an issue with iterating over the collection.  This should
                // be ok as we include any successful details that happened, and then can try again later to
                // process the rest of the pending requests.
            }
			
            // Also runs after the catch, so requests sent or cancelled before an exception still
            // leave the pending queue.
            foreach (var requestToRemove in toRemoveFromQueue)
				_pendingRequests.Remove(requestToRemove);

			return numberOfRequestsSent;
		}
        #endregion
    }
}
