/*
 * Specializes shared record request bases for files. Rename, move and copy read their replies into
 * file records. Delete sends an HTTP DELETE to the item's own path with no body. Move and copy
 * differ only in the operation name they hand to the base.
 */
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatRenameFileRequest : WildcatRenameRecordRequest
    {
        public WildcatRenameFileRequest(string fileId, string newName, RestRequestCallbacks callbacks = null)
            : base(fileId, newName, callbacks)
        {
        }

        /// <summary>
        /// The rename base is reused as it is; only the reply is read as a file record.
        /// </summary>
        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }

    public sealed class WildcatMoveFileRequest : WildcatMoveRecordRequest<WildcatFile>
    {
        public WildcatMoveFileRequest(string folderId, string newFolderName, string newParentFolderId, RestRequestCallbacks callbacks = null)
            : base(folderId, newFolderName, newParentFolderId, callbacks)
        {
        }

        /// <summary>
        /// The base receives move here and copy in the copy request; nothing else separates the two
        /// classes.
        /// </summary>
        protected override string Operation
        {
            get { return "move"; }
        }

        protected override WildcatFile CreateRecord(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }

    public sealed class WildcatCopyFileRequest : WildcatMoveRecordRequest<WildcatFile>
    {
        public WildcatCopyFileRequest(string folderId, string newFileName, string newParentFolderId, RestRequestCallbacks callbacks = null)
            : base(folderId, newFileName, newParentFolderId, callbacks)
        {
        }

        protected override string Operation
        {
            get { return "copy"; }
        }

        protected override WildcatFile CreateRecord(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }

    /// <summary>
    /// The delete request in the other file PUTs to api/items/delete. This one instead targets the
    /// item's own path and has no result conversion.
    /// </summary>
    public class WildcatDeleteFileRequest : RestRequest
    {
        private readonly string _fileId;
        private const string _basePath = "api/items";

        public WildcatDeleteFileRequest(string fileId, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _fileId = fileId;
        }

        /// <summary>
        /// For file id 42 the request is DELETE api/items/42.
        /// </summary>
        internal override string Url
        {
            // api/items/${itemId}
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_fileId); }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Delete; }
        }
    }
}
