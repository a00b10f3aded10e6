/*
 * Requests that send or fetch file contents. WildcatFileContentRequest builds a multipart form
 * from a local file. Upload posts that form to the record base path with a folder and a name, and
 * update posts it to a file's content URL with a sync version. Download relies on
 * DownloadWildcatItemRequest to fetch a file's contents into a local path. Each Execute stores its
 * arguments so that ResendInternal can repeat the same call.
 */
using System.IO;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatFileContentRequest : WildcatFileRequest
    {
        protected WildcatFileContentRequest(RestRequestCallback callback) : base(callback) {}

        /// <summary>
        /// Only the type and contents parts are always present; parentId, name and syncVersion are
        /// added only when given.
        /// </summary>
        protected static HttpContent CreateMultipartContent(FileInfo sourceFileInfo, string folderId, string targetFileName, int? syncVersion)
        {
            // The file part is created from the FileInfo with the media type string "binary".
            var fileContent = HttpContent.Create(sourceFileInfo, "binary");
            var form = new HttpMultipartMimeForm();

            if (!string.IsNullOrEmpty(folderId))
            {
                form.Add("parentId", folderId);
            }

            form.Add("type", "file");

            if (!string.IsNullOrEmpty(targetFileName))
            {
                form.Add("name", targetFileName);
            }

            // Only null is left out; a sync version of 0 is still sent.
            if (syncVersion.HasValue)
            {
                form.Add("syncVersion", syncVersion.ToString());
            }

            var filePath = sourceFileInfo.FullName;

            // The contents part is added with the file's full local path alongside it.
            form.Add("contents", filePath, fileContent);

            return form.CreateHttpContent();
        }
    }


    public class WildcatUploadFileRequest : WildcatFileContentRequest
    {
        #region Private fields

        private string _folderId;
        private string _filePath;
        private string _targetFileName;

        #endregion

        #region Constructors

        public WildcatUploadFileRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.UploadFile; } }

        #region Public methods

        public bool Execute(string folderId, string filePath, string targetFileName)
        {
            _folderId = folderId;
            _filePath = filePath;
            _targetFileName = targetFileName;

            // A new file is posted to the base path, and its target folder travels inside the
            // form.
            var url = RecordRequestsUrls.BasePath;

            var fileInfo = new FileInfo(filePath);
            // No sync version is passed, so the upload form has no syncVersion part.
            var content = CreateMultipartContent(fileInfo, folderId, targetFileName, null);

            return SendPostRequest(url, content);
        } 
        #endregion

        /// <summary>
        /// Repeats Execute with the stored values, so a new FileInfo and form are built from the
        /// same local path.
        /// </summary>
        internal override bool ResendInternal()
        {
            return Execute(_folderId, _filePath, _targetFileName);
        }
    }

    public class WildcatUpdateContentRequest : WildcatFileContentRequest
    {
        #region Private fields

        private string _fileId;
        private string _filePath;
        private int _syncVersion; 

        #endregion

        #region Constructors

        public WildcatUpdateContentRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.UpdateContent; } }

        
        #region Public methods

        public bool Execute(string fileId, string filePath, int syncVersion)
        {
            _fileId = fileId;
            _filePath = filePath;
            _syncVersion = syncVersion;
            // The update targets the existing file's content URL rather than the base path.
            var url = RecordRequestsUrls.GetContentUrl(fileId);
            var fileInfo = new FileInfo(filePath);
            // Folder and name are null, so the form carries only type, syncVersion and contents.
            var content = CreateMultipartContent(fileInfo, null, null, syncVersion);

            return SendPostRequest(url, content);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId, _filePath, _syncVersion);
        }
    }

    public class WildcatDownloadFileRequest : DownloadWildcatItemRequest
    {
        #region Private fields

        private string _fileId; 

        #endregion

        #region Constructors

        /// <summary>
        /// filePath is the local destination the downloaded contents are written to.
        /// </summary>
        public WildcatDownloadFileRequest(RestRequestCallback callback, string filePath)
            : base(callback, filePath) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.DownloadFile; } }

        
        #region Public methods

        public bool Execute(string fileId)
        {
            _fileId = fileId;
            // The same content URL helper builds the path for both file ids and version ids.
            var relativeUrl = RecordRequestsUrls.GetContentUrl(fileId);

            return base.Execute(relativeUrl);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId);
        }
    }
}
