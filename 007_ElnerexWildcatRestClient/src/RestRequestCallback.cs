/*
 * Lets callers follow one request. Its properties read state from the linked RestRequest, and the
 * empty virtual hooks are overridden to react to sending, resending, completion, cancellation and
 * failure. The internal OnRequestFailed overloads wrap an exception or status codes in a
 * RestRequestError before calling the public hook.
 */
using System;
using System.Net;

namespace Elnerex.Wildcat.RestClient
{
	public abstract class RestRequestCallback
	{
		public RestRequestType RequestType
		{
			get
			{
				if (RestRequest != null)
				{
					return RestRequest.RequestType;
				}
				return RestRequestType.Unspecified;
			}
		}

		/// <summary>
		/// Unlike RequestType, this property and the ones below read RestRequest without a null
		/// check, so the request must be linked first.
		/// </summary>
		public object Result
		{
			get { return RestRequest.Result; }
		}

		public int ResendAttempts
		{
			get { return RestRequest.ResendAttempts; }
		}

		/// <summary>
		/// Returns true if cancellation of this request is pending.
		/// </summary>
		public bool CancellationPending
		{
			get { return RestRequest.CancellationRequested; }
		}

		public bool RequestCancelled
		{
			get { return RestRequest.RequestCancelled; }
		}

		public bool IsSuccessful
		{
			get { return RestRequest.IsSuccessful; }
		}

		public void CancelRequest()
		{
			// Cancellation is only flagged here. ProcessPendingCancellationRequests later sees
			// CancellationPending, calls OnRequestCancelled and drops the request.
			RestRequest.IsSuccessful = false;
			RestRequest.CancellationRequested = true;
		}

		public virtual void OnRequestReceived()
		{

		}

		public virtual void OnBeforeSendRequest()
		{

		}

		public virtual void OnSendRequestFailed(Exception exception)
		{

		}

		public virtual void OnRequestResent()
		{

		}

		public virtual void OnRequestComplete()
		{

		}

		/// <summary>
		/// Derived classes should only override this method to perform any additional tasks related to
		/// request cancellation and should call the base implementation
		/// </summary>
		public virtual void OnRequestCancelled()
		{

		}

		public virtual void OnRequestFailed(IRestRequestError errorInfo, bool retrying)
		{

		}

		internal RestRequest RestRequest { get; set; }

		internal void OnRequestFailed(Exception exception, bool retrying)
		{
			// An exception is reported as BadRequest with a Wildcat status code of -1.
			OnRequestFailed(new RestRequestError(exception, HttpStatusCode.BadRequest, -1), retrying);
		}

		internal void OnRequestFailed(HttpStatusCode httpStatusCode, int wildcatStatusCode, bool retrying)
		{
			OnRequestFailed(new RestRequestError(null, httpStatusCode, wildcatStatusCode), retrying);
		}
	}
}
