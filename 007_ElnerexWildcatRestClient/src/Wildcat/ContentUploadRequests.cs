/*
 * Builds the two multipart upload requests against the items endpoint. One posts a new file into a
 * folder. The other posts new contents for an existing file, together with a sync version. Each
 * assembles its form in CreateContent and reads the JSON reply into a file record.
 */
using System.Net.Http;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatUploadFileRequest : RestRequest<JObject>
    {
        private readonly string _folderId;
        private readonly string _filePath;
        private readonly string _targetFileName;
        private const string _basePath = "api/items";
        
        public WildcatUploadFileRequest(string folderId, string filePath, string targetFileName, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _folderId = folderId;
            _filePath = filePath;
            _targetFileName = targetFileName;
        }

        internal override string Url
        {
            // api/items
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        /// <summary>
        /// Form fields are the folder id as parentId, the literal value file as type, and the
        /// file's bytes. A name field is added only when a target name is given, so an empty or
        /// null name sends no name field at all.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            var content = new MultipartFormDataContent();
            try
            {
                content.AddStringConent(_folderId, "parentId");
                content.AddStringConent("file", "type");
                content.AddFileContent(_filePath);
                if (!string.IsNullOrEmpty(_targetFileName))
                {
                    content.AddStringConent(_targetFileName, "name");
                }
                return content;
            }
            catch
            {
                content.Dispose();
                throw;
            }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }

    public class WildcatUpdateContentRequest : RestRequest<JObject>
    {
        private readonly string _fileId;
        private readonly string _filePath;
        private readonly int _syncVersion;
        private const string _basePath = "api/items";
        
        public WildcatUpdateContentRequest(string fileId, string filePath, int syncVersion, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _fileId = fileId;
            _filePath = filePath;
            _syncVersion = syncVersion;
        }

        internal override string Url
        {
            // api/items/${fileId}/contents
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_fileId).AppendPath("contents").Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        /// <summary>
        /// The sync version is sent as its decimal text in the syncVersion field (7 goes as "7"),
        /// followed by the file contents. There is no name or parent field, so only the contents of
        /// the file named in the path are posted.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            var content = new MultipartFormDataContent();
            try
            {
                content.AddStringConent(_syncVersion.ToString(), "syncVersion");
                content.AddFileContent(_filePath);
                return content;
            }
            catch
            {
                // This is the same cleanup as the upload request: on failure the form is disposed
                // and the exception rethrown.
                content.Dispose();
                throw;
            }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFile(jObject);
        }
    }
}
