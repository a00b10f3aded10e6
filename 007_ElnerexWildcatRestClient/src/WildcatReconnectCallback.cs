/*
 * Handles the outcome of a reconnect attempt. Either way it first clears the client's Reconnecting
 * flag. On success it reports the new session id; on failure it reports the failure and then
 * cancels all queued requests.
 */
namespace Elnerex.Wildcat.RestClient
{
	internal class WildcatReconnectCallback : RestRequestCallback
	{
		public WildcatReconnectCallback()
		{
		}

		public override void OnRequestComplete()
		{
			WildcatClient.Reconnecting = false;
			var restClient = WildcatClient.RestClientNotifications;
			if (restClient != null) {
				// handle re-authentication
				var requestResults = Result as WildcatConnectRequest.RequestResults;
				if (requestResults != null) {
					restClient.OnAuthenticated(requestResults.MjSessionId);
				}
			}
		}

		public override void OnRequestFailed(IRestRequestError errorInfo, bool retrying)
		{
			WildcatClient.Reconnecting = false;
			var restClient = WildcatClient.RestClientNotifications;
			if (restClient != null) {
				restClient.OnFailedToReauthenticate();
			}
			WildcatClient.CancelAllRequests();
		}

		private WildcatClient WildcatClient
		{
			get { return WildcatClient.GetRestClient(); }
		}
	}
}
