/*
 * Renames a file by PUTting a single name field to the file's item URL. The id and new name are
 * stored so ResendInternal can send the same change again.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatRenameFileRequest : WildcatFileRequest
    {
        #region fields

        private string _fileId;
        private string _newName;
        #endregion

        #region constructor

        public WildcatRenameFileRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.RenameFile; }
        }
        #endregion

        #region public methods

        public bool Execute(string fileId, string newName)
        {
            _fileId = fileId;
            _newName = newName;
            string requestUrl = RecordRequestsUrls.GetItemUrl(fileId);
            // The body holds only the "name" key and the new value, and is sent to the same item
            // URL that GetFile and DeleteFile use.
            HttpContent requestContent = RestRequest.CreateContent("name", newName);
            return SendPutRequest(requestUrl, requestContent);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_fileId, _newName);
        }
        #endregion
    }
}
