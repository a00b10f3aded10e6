/*
 * Undoes a check-out by sending DELETE to the file's check-out URL; the file id is kept so
 * ResendInternal can repeat the call.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatUndoCheckOutRequest : WildcatFileRequest
	{
		private string _fileId;

		public WildcatUndoCheckOutRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.UndoCheckIn; }
		}

		public bool Execute(string fileId)
		{
			_fileId = fileId;

			string url = RecordRequestsUrls.GetCheckoutUrl(fileId);
			return SendDeleteRequest(url);
		}

		internal override bool ResendInternal()
		{
			return Execute(_fileId);
		}
	}
}
