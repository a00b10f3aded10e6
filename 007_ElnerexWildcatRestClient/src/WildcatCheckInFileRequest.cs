/*
 * Checks a file back in by sending PUT to the file's check-out URL, with createVersion as true or
 * false. The same URL takes POST to check out and DELETE to undo a check-out. Both arguments are
 * kept for ResendInternal.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatCheckInFileRequest : WildcatFileRequest
	{
		private string _fileId;
		private bool _createVersion;

		public WildcatCheckInFileRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.CheckIn; }
		}

		public bool Execute(string fileId, bool createVersion)
		{
			_fileId = fileId;
			_createVersion = createVersion;
			
			string url = RecordRequestsUrls.GetCheckoutUrl(fileId);
			var content = RestRequest.CreateContent("createVersion", createVersion ? "true" : "false");
			return SendPutRequest(url, content);
		}

		internal override bool ResendInternal()
		{
			return Execute(_fileId, _createVersion);
		}
	}
}
