/*
 * Logs out by sending DELETE to the same authenticate URL that connect posts to, with the resend
 * limit set to zero. The client is terminated whether response processing ends or fails.
 */
namespace Elnerex.Wildcat.RestClient
{
	internal class WildcatDisconnectRequest : WildcatRequest
	{
		private string _authenticateUrl = UserRequestsUrls.AuthenticateUrl;

		public WildcatDisconnectRequest(RestRequestCallback callback) : base(callback)
		{
			MaximumResendAttempts = 0;
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.Disconnect; }
		}

		public bool Execute()
		{
			return SendDeleteRequest(_authenticateUrl);
		}

		internal override bool ResendInternal()
		{
			return Execute();
		}

		internal override void OnResponseProcessingEnded()
		{
			WildcatClient.Terminate();
		}

		internal override void OnResponseProcessingFailed()
		{
			WildcatClient.Terminate();
		}
	}
}
