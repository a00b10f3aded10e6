/*
 * Deletes one file by sending a DELETE to its item URL. The id is stored so ResendInternal can
 * issue the same request again.
 */
namespace Elnerex.Wildcat.RestClient
{
    public class WildcatDeleteFileRequest : WildcatRequest
    {
		#region fields

        private string _fileId;
        #endregion

		#region constructor

        public WildcatDeleteFileRequest(RestRequestCallback callback) : base(callback)
        {
        }
		#endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.DeleteFile; }
        }
        #endregion

		#region public methods

        public bool Execute(string fileId)
        {
            // Stored before sending, so the id is already available to ResendInternal whatever the
            // outcome of this call.
            _fileId = fileId;
            string fileUrl = RecordRequestsUrls.GetItemUrl(fileId);
            return base.SendDeleteRequest(fileUrl);
        }
		#endregion

		#region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_fileId);
        }
		#endregion
    }
}
