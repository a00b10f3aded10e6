/*
 * Resends queued requests on a Windows Forms timer, so the checks run on the UI thread. On each
 * tick it resends every request whose wait has passed and removes it from this queue; the other
 * requests wait for a later tick.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Elnerex.Wildcat.RestClient
{
	/// <summary>
	/// This class is used to resend REST requests if no response is received from the server.
	/// </summary>
	internal class RestRequestsResender : PendingRequestsHelper
	{
		public RestRequestsResender()
		{
			UseAdaptiveDelay = true;
		}

		private Timer _timer = new Timer();
		private int _baseDelay = 10 * 1000; // 10 seconds

		public void Start()
		{
			_timer.Interval = BaseDelay;
			_timer.Tick += new EventHandler(OnResendRequestsTimer);
			_timer.Start();
		}

		public void Stop()
		{
			_timer.Stop();
		}

		public bool UseAdaptiveDelay { get; set; }

		public int BaseDelay
		{
			get { return _baseDelay; }
			set
			{
				// Zero or negative values are ignored, and a valid value also updates the running
				// timer interval.
				if (value > 0) {
					_timer.Interval = _baseDelay = value;
				}
			}
		}

		private void OnResendRequestsTimer(object sender, EventArgs e)
		{
			ResendRequests();
		}

		private void ResendRequests()
		{
			List<RestRequest> requestsToResend = new List<RestRequest>();
			DateTime now = DateTime.Now;
			foreach (RestRequest request in _requests) {
				double timeSinceLastResponse = now.Subtract(request.ResponseReceivedTime).TotalMilliseconds;
				int delay = 1; 
				if (UseAdaptiveDelay && request.ResendAttempts > 0) {
					// Wait times are measured from ResponseReceivedTime, with BaseDelay at 10000
					// ms. With no earlier resends, or with UseAdaptiveDelay off, the wait is 10 s.
					// One resend gives 2 << 0 = 2, so 20 s; two give 4, so 40 s; three give 8, so
					// 80 s.
					delay = 2 << (request.ResendAttempts - 1); // doubling for each attempt 
				}
				if (timeSinceLastResponse >= delay * BaseDelay) {
					try {
						request.Resend();
					}
					catch (Exception ex) {
						// A request whose resend throws is reported to its callback and, like a
						// resent request, is not kept in the queue.
						LogWriter.LogInfo("Exception during resending REST request: " + ex.Message);
						request.Callback.OnSendRequestFailed(ex);
					}
				}
				else {
					requestsToResend.Add(request);
				}
			}
			_requests.Clear();
			_requests = requestsToResend;
		}
	}
}
