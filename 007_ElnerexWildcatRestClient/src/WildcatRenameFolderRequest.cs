/*
 * Renames a folder by PUTting a name field to its item URL, and the folder base class parses the
 * response as a single WildcatFolder. The folder id and new name are stored before sending so
 * ResendInternal can repeat the rename.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatRenameFolderRequest : WildcatFolderRequest
    {
        #region fields

        private string _folderId;
        private string _newName;
        #endregion

        #region constructor

        public WildcatRenameFolderRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.RenameFolder; }
        }
        #endregion

        #region public methods

        public bool Execute(string folderId, string newName)
        {
            _folderId = folderId;
            _newName = newName;
            string requestUrl = RecordRequestsUrls.GetItemUrl(folderId);
            // Built the same way as the file rename body, with "name" as its only key.
            HttpContent requestContent = RestRequest.CreateContent("name", newName);
            return SendPutRequest(requestUrl, requestContent);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_folderId, _newName);
        }
        #endregion
    }
}
