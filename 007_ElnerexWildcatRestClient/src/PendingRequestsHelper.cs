/*
 * Keeps a list of queued requests and cancels or resends them in bulk. Each cancelling path tells
 * the request's callback through OnRequestCancelled, while resending hands each request back to
 * Resend.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
	internal class PendingRequestsHelper
	{
		protected List<RestRequest> _requests = new List<RestRequest>();

		public int RequestCount
		{
			get { return _requests.Count; }
		}

		public void AddRequest(RestRequest request)
		{
			_requests.Add(request);
		}

		public void InsertRequest(RestRequest request, int index)
		{
			_requests.Insert(index, request);
		}

		public bool CancelRequest(RestRequest request)
		{
			bool result = _requests.Remove(request);
			// The callback is notified only if the request was actually in the list.
			if (result) {
				request.Callback.OnRequestCancelled();
			}
			return result;
		}

		public void CancelAllRequests()
		{
			foreach (RestRequest request in _requests) {
				request.Callback.OnRequestCancelled();
			}
			_requests.Clear();
		}

		public void ProcessPendingCancellationRequests()
		{
			// Rebuilds the list: requests whose callbacks asked for cancellation are notified and
			// dropped, and the rest stay queued.
			var requestsToResend = new List<RestRequest>();
			foreach (RestRequest request in _requests) {
				if (request.Callback.CancellationPending) {
					request.Callback.OnRequestCancelled();
				}
				else {
					requestsToResend.Add(request);
				}
			}
			_requests.Clear();
			_requests = requestsToResend;
		}

		public void ResendAllRequests()
		{
			foreach (RestRequest request in _requests) {
				request.Resend();
			}
			_requests.Clear();
		}
	}
}
