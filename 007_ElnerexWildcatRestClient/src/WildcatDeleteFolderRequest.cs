/*
 * Deletes one folder by sending a DELETE to its item URL, which has the same form as the URL used
 * for files. The folder id is kept so ResendInternal can repeat the call.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatDeleteFolderRequest : WildcatRequest
    {
        #region fields

        private string _folderId;
        #endregion

        #region constructor

        public WildcatDeleteFolderRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.DeleteFolder; }
        }
        #endregion

        #region public methods

        public bool Execute(string folderId)
        {
            // Set first, so ResendInternal, which just calls Execute again, rebuilds the identical
            // URL.
            _folderId = folderId;
            string requestUrl = RecordRequestsUrls.GetItemUrl(folderId);
            return base.SendDeleteRequest(requestUrl);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return this.Execute(_folderId);
        }
        #endregion
    }
}
