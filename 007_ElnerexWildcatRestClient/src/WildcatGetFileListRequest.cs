/*
 * Lists the files in a folder by GETting a URL built from the parent folder id and a flag for
 * including deleted files. Parsing into WildcatFile objects comes from the file-list base class,
 * and the last arguments are kept for ResendInternal.
 */
namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    public class WildcatGetFileListRequest : WildcatFileListRequest
    {
        #region fields

        private string _parentFolderId;
        private bool _showDeleted;
        #endregion

		#region constructor

        public WildcatGetFileListRequest(RestRequestCallback callback) : base(callback)
        {
        }
		#endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetFiles; }
        }
        #endregion

		#region public methods

        public bool Execute(string parentFolderId)
        {
            // Deleted files are left out unless the two-argument overload is called with true.
            return Execute(parentFolderId, false);
        }

        public bool Execute(string parentFolderId, bool showDeleted)
        {
            _parentFolderId = parentFolderId;
            _showDeleted = showDeleted;
            string requestString = RecordRequestsUrls.GetFilesUrl(parentFolderId, showDeleted);
            return base.SendGetRequest(requestString);
        }
		#endregion

		#region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_parentFolderId, _showDeleted);
        }
		#endregion
    }
}
