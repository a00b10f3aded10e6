/*
 * Fetches one file by GETting its item URL. The file id is stored before the request so
 * ResendInternal can repeat it with the same id.
 */
namespace Elnerex.Wildcat.RestClient
{
    public class WildcatGetFileRequest : WildcatFileRequest
    {
        #region fields

        private string _fileId;
        #endregion

        #region constructor

        public WildcatGetFileRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetFile; }
        }
        #endregion

        #region public methods

        public bool Execute(string fileId)
        {
            _fileId = fileId;
            // The rename and delete file requests use this same item URL; only the HTTP method and
            // body differ.
            string fileUrl = RecordRequestsUrls.GetItemUrl(_fileId);
            return SendGetRequest(fileUrl);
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
