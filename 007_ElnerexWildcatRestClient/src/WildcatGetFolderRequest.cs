/*
 * Fetches one folder's details by GETting a folder URL that also says whether deleted items should
 * be counted. Single-folder parsing comes from WildcatFolderRequest, and the id and flag are kept
 * for ResendInternal.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatGetFolderRequest : WildcatFolderRequest
    {
        #region fields

        private string _folderId;
        private bool _countDeletedItems;
        #endregion

        #region constructor

        public WildcatGetFolderRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetFolder; }
        }
        #endregion

        #region public methods

        public bool Execute(string folderId)
        {
            // Deleted items are not counted unless the two-argument overload is called with true.
            return Execute(folderId, false);
        }

        public bool Execute(string folderId, bool countDeletedItems)
        {
            _folderId = folderId;
            _countDeletedItems = countDeletedItems;
            string folderUrl = RecordRequestsUrls.GetFolderUrl(_folderId, _countDeletedItems);
            return base.SendGetRequest(folderUrl);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return this.Execute(_folderId, _countDeletedItems);
        }
        #endregion
    }
}
