/*
 * Checks a file out by sending POST to the file's check-out URL, the same URL that check-in sends
 * PUT to, with createVersion as true or false. Both arguments are stored so ResendInternal can
 * repeat the call.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatCheckOutFileRequest : WildcatFileRequest
	{
		private string _fileId;
		private bool _createVersion;

		public WildcatCheckOutFileRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.CheckOut; }
		}

		public bool Execute(string fileId, bool createVersion)
		{
			_fileId = fileId;
			_createVersion = createVersion;
			
			string url = RecordRequestsUrls.GetCheckoutUrl(fileId);
			var content = RestRequest.CreateContent("createVersion", createVersion ? "true" : "false");
			return SendPostRequest(url, content);
		}

		internal override bool ResendInternal()
		{
			return Execute(_fileId, _createVersion);
		}
	}
}
