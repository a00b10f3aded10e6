/*
 * Creates a folder under a parent by POSTing a form-encoded body to the records base path. The
 * response is read as a single folder by the base class, and the arguments are kept for
 * ResendInternal.
 */
using System;
using Microsoft.Http;
using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatCreateFolderRequest : WildcatFolderRequest
    {
        #region fields

        private string _parentFolderId;
        private string _folderName;
        #endregion

        #region constructor

        public WildcatCreateFolderRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.CreateFolder; }
        }
        #endregion

        #region public methods

        public bool Execute(string parentFolderId, string folderName)
        {
            _parentFolderId = parentFolderId;
            _folderName = folderName;
            // Only the name passes through Uri.EscapeDataString, and a null name becomes empty.
            // For example, parent 42 and name "My Docs" produce
            // parentId=42&name=My%20Docs&type=folder.
            string requestString = string.Format(CultureInfo.InvariantCulture, "parentId={0}&name={1}&type=folder", parentFolderId, Uri.EscapeDataString(folderName ?? string.Empty));
            HttpContent content = HttpContent.Create(requestString, wwwFormUrlencodedContentTypeString);
            return base.SendPostRequest(RecordRequestsUrls.BasePath, content);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return this.Execute(_parentFolderId, _folderName);
        }
        #endregion
    }
}
