/*
 * Requests on folders, built on the same api/items routes as other records. Getting and creating a
 * folder define their own URL, method and body. Listing, renaming, moving and copying only supply
 * what the generic record request bases leave open: the record type, the operation name and how a
 * reply object becomes a WildcatFolder. Every reply that holds a folder is wrapped in a
 * WildcatFolder.
 */
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// GET api/items/{folderId}; with countDeletedItems the counts include deleted records.
    /// </summary>
    public class WildcatGetFolderRequest : RestRequest<JObject>
    {
        private readonly string _folderId;
        private readonly bool _countDeletedItems;
        private const string _basePath = "api/items";

        public WildcatGetFolderRequest(string folderId, bool countDeletedItems = false, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _folderId = folderId;
            _countDeletedItems = countDeletedItems;
        }

        internal override string Url
        {
            get
            {
                var url = new Framework.UrlQueryBuilder(_basePath).AppendPath(_folderId);
                // showDeleted=true is added only when asked for. Otherwise the parameter is left
                // out rather than sent as false.
                if (_countDeletedItems)
                {
                    url.AppendQueryItem("showDeleted", "true");
                }
                return url.Url;
            }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }
    }

    /// <summary>
    /// Lists the subfolders of parentFolderId through the generic list request, which puts the
    /// RecordType value "folder" into the type query parameter.
    /// </summary>
    public class WildcatGetFolderListRequest : WildcatGetRecordListRequest<WildcatFolder>
    {
        public WildcatGetFolderListRequest(string parentFolderId, bool showDeleted = false, RestRequestCallbacks callbacks = null)
            : base(parentFolderId, showDeleted, callbacks)
        {
        }

        protected override WildcatFolder CreateRecord(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }

        protected override string RecordType
        {
            get { return "folder"; }
        }
    }

    /// <summary>
    /// POST api/items with parentId, name and type=folder; the reply is the new folder.
    /// </summary>
    public class WildcatCreateFolderRequest : RestRequest<JObject>
    {
        private readonly string _parentFolderId;
        private readonly string _folderName;
        private const string _basePath = "api/items";

        public WildcatCreateFolderRequest(string parentFolderId, string folderName, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _parentFolderId = parentFolderId;
            _folderName = folderName;
        }

        /// <summary>
        /// Posts to the collection root; the parent is named in the form body, not in the path.
        /// </summary>
        internal override string Url
        {
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        protected override HttpContent CreateContent()
        {
            // The fields go as multipart form data, each added with the value first and the field
            // name second. A null name is sent as an empty string, while the parent id is passed
            // as it is.
            var content = new MultipartFormDataContent();
            content.AddStringConent(_parentFolderId, "parentId");
            content.AddStringConent(_folderName ?? string.Empty, "name");
            content.AddStringConent("folder", "type");
            return content;
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }
    }

    /// <summary>
    /// Sends the base class's PUT with the new name and reads the renamed record back as a folder.
    /// </summary>
    public class WildcatRenameFolderRequest : WildcatRenameRecordRequest
    {
        public WildcatRenameFolderRequest(string folderId, string newName, RestRequestCallbacks callbacks = null)
            : base(folderId, newName, callbacks)
        {
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }
    }

    /// <summary>
    /// Move and copy differ only in the Operation value that the base puts into the JSON body. Both
    /// return the first record of the reply as a folder, or null when the reply holds none.
    /// </summary>
    public sealed class WildcatMoveFolderRequest : WildcatMoveRecordRequest<WildcatFolder>
    {
        /// <summary>
        /// A null or empty newFolderName keeps the folder's name, because the base then leaves
        /// newFileNames out of the body.
        /// </summary>
        public WildcatMoveFolderRequest(string folderId, string newFolderName, string newParentFolderId, RestRequestCallbacks callbacks = null)
            : base(folderId, newFolderName, newParentFolderId, callbacks)
        {
        }

        protected override string Operation
        {
            get { return "move"; }
        }

        protected override WildcatFolder CreateRecord(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }
    }

    public sealed class WildcatCopyFolderRequest : WildcatMoveRecordRequest<WildcatFolder>
    {
        public WildcatCopyFolderRequest(string folderId, string newFolderName, string newParentFolderId, RestRequestCallbacks callbacks = null)
            : base(folderId, newFolderName, newParentFolderId, callbacks)
        {
        }

        protected override string Operation
        {
            get { return "copy"; }
        }

        protected override WildcatFolder CreateRecord(JObject jObject)
        {
            return new WildcatFolder(jObject);
        }
    }

    /// <summary>
    /// DELETE api/items/{folderId}, the same route as deleting a file.
    /// </summary>
    public class WildcatDeleteFolderRequest : WildcatDeleteFileRequest
    {
        public WildcatDeleteFolderRequest(string folderId, RestRequestCallbacks callbacks = null)
            : base(folderId, callbacks)
        {
        }
    }
}
