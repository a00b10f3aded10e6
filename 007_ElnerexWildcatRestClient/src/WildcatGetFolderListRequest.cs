/*
 * Lists the subfolders of a parent folder by GETting a URL built from the parent id and a
 * show-deleted flag. The JSON array in the response becomes a list of WildcatFolder objects. Both
 * arguments are stored so ResendInternal can rebuild the same URL.
 */
using System.Collections.Generic;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatGetFolderListRequest : WildcatRequest
    {
        #region fields

        private string _parentFolderId;
        private bool _showDeleted;
        #endregion

        #region constructor

        public WildcatGetFolderListRequest(RestRequestCallback callback) : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.GetFolders; }
        }
        #endregion

        #region public methods

        public bool Execute(string parentFolderId)
        {
            // Defaults to hiding deleted folders.
            return Execute(parentFolderId, false);
        }
        
        public bool Execute(string parentFolderId, bool showDeleted)
        {
            _parentFolderId = parentFolderId;
            _showDeleted = showDeleted;
            // Reads the field that was just assigned, so its value always equals the showDeleted
            // argument.
            string requestUrl = RecordRequestsUrls.GetSubfoldersUrl(parentFolderId, this._showDeleted);
            return SendGetRequest(requestUrl);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return this.Execute(_parentFolderId, _showDeleted);
        }

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // Each JSON entry is wrapped in array order; an empty array gives an empty list.
            List<JsonFolderData> jsonFolders = HttpResponseUtilities<List<JsonFolderData>>.Deserialize(httpResponseMessage);
            List<WildcatFolder> folders = new List<WildcatFolder>();
            foreach (JsonFolderData jsonFolder in jsonFolders)
            {
                folders.Add(new WildcatFolder(jsonFolder));
            }

            return folders;
        }
        #endregion
    }
}
