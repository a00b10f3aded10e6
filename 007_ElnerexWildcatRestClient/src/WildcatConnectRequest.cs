/*
 * Logs in and collects the session id, the user and the accounts with their roles. While the POST
 * is in flight the client suspends other sends, and sending resumes when response processing
 * starts. Requests waiting for a session id are resent once processing ends, and a processing
 * failure terminates the client. Response cookies are passed to the client together with this
 * request.
 */
using Microsoft.Http;
using System.Globalization;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
	public class WildcatConnectRequest : WildcatRequest, IProcessResponseCookies
	{
		private string _userId;
		private string _password;

		private string _authenticateUrl = UserRequestsUrls.AuthenticateUrl;

		internal WildcatConnectRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.Connect; }
		}

		public RequestResults Results { get; internal set; }

		internal bool Execute(string userId, string password)
		{
			_userId = userId;
			_password = password;

			// Credentials are stored so ResendInternal can log in again with the same values.
			HttpContent requestContent = CreateAuthenticateRequestContent(userId, password);
			return SendPostRequest(_authenticateUrl, requestContent);
		}

		internal override bool ResendInternal()
		{
			return Execute(_userId, _password);
		}

		internal override void OnRequestSent()
		{
			WildcatClient.SuspendSendingRequests();
		}

		internal override void OnResponseProcessingStart()
		{
			WildcatClient.ResumeSendingRequests();
		}

		internal override void OnResponseProcessingEnded()
		{
			// after we authenticated we can get a new session id
			WildcatClient.ResendRequestsWaitingForNewSessionId();
		}

		internal override void OnResponseProcessingFailed()
		{
			// if we can't connect then we have no choice but to terminate everything
			WildcatClient.Terminate();
		}

		internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
		{
			JsonConnectResponseData responseData = HttpResponseUtilities<JsonConnectResponseData>.Deserialize(httpResponseMessage);
			Results = new RequestResults();
			Results.User = new WildcatUser(responseData);
			Results.MjSessionId = responseData.MjSessionId;
			foreach (JsonAccountData jsonAccountData in responseData.Accounts) {
				// WildcatAccount does not override equality, so each new account is a distinct key
				// and Add cannot collide. The value stored is the account's role string.
				Results.Accounts.Add(new WildcatAccount(jsonAccountData), jsonAccountData.Role);
			}
			return Results;
		}

		void IProcessResponseCookies.ProcessResponseCookies(Dictionary<string, string> cookies)
		{
			WildcatClient.ProcessResponseCookies(this, cookies);
		}

		private static HttpContent CreateAuthenticateRequestContent(string userId, string password)
		{
			userId = JsonUtilities.ConvertSpecialCharacters(userId);
			password = JsonUtilities.ConvertSpecialCharacters(password);
			// Doubled braces are literal braces, so user a and password b give {"user":"a",
			// "password":"b"}. Each value is inserted after ConvertSpecialCharacters has run on
			// it.
			string format = "{{\"user\":\"{0}\", \"password\":\"{1}\"}}";
			return HttpContent.Create(string.Format(CultureInfo.InvariantCulture, format, userId, password));
		}

		public class RequestResults
		{
			internal RequestResults()
			{
				Accounts = new Dictionary<WildcatAccount, string>();
			}

			public string MjSessionId { get; internal set; }

			public WildcatUser User { get; internal set; }

			public Dictionary<WildcatAccount, string> Accounts { get; internal set; }
		}
	}
}
