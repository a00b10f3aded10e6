/*
 * Requests for file versions: create, change description, delete, list and promote.
 * WildcatFileVersionRequest deserializes one version from the response and writes JSON description
 * bodies by string formatting. Delete, list and promote derive from WildcatRequest directly
 * because their responses differ: none, a list of versions, and a file record. Each Execute stores
 * its arguments so that ResendInternal can replay the call.
 */
using System.Globalization;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class WildcatFileVersionRequest : WildcatRequest
    {
        protected WildcatFileVersionRequest(RestRequestCallback callback) : base(callback) { }

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            var jsonVersionData = HttpResponseUtilities<JsonFileVersionData>.Deserialize(httpResponseMessage);
            return new WildcatFileVersion(jsonVersionData);
        }

        /// <summary>
        /// The doubled braces are literal braces for string.Format. The description is inserted as
        /// given, so "v2" gives {"versionDescription":"v2"}, and the callers escape it before
        /// calling.
        /// </summary>
        protected static HttpContent CreateVersionDescriptionContent(string description)
        {
            const string jsonString = "{{\"versionDescription\":\"{0}\"}}";

            return HttpContent.Create(string.Format(CultureInfo.InvariantCulture, jsonString, description), jsonContentTypeString);
        }

        /// <summary>
        /// All three values are inserted as given; Execute passes the description in already
        /// escaped.
        /// </summary>
        protected static HttpContent CreateVersionDescriptionContent(string fileId, string versionId, string description)
        {
            const string jsonString = "{{\"fileId\":\"{0}\",\"versionId\":\"{1}\", \"versionDescription\":\"{2}\"}}";

            return HttpContent.Create(string.Format(CultureInfo.InvariantCulture, jsonString, fileId, versionId, description), jsonContentTypeString);
        }
    }

    public class WildcatCreateFileVersionRequest : WildcatFileVersionRequest
    {
        private string _fileId;
        private string _description;

        #region Constructors

        public WildcatCreateFileVersionRequest(RestRequestCallback callback) : base(callback) {} 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.CreateFileVersion; } }

        
        #region Public methods

        public bool Execute(string fileId, string description)
        {
            _fileId = fileId;
            // The stored description is unescaped, and ResendInternal passes it back through
            // Execute, so a resend escapes it only once.
            _description = description;
            // The version URL for a new version is built from the file id.
            var relativeUrl = VersionRequestsUrls.GetFileVersionUrl(_fileId);
            // The description is escaped here at send time, when the body is built.
            var version = CreateVersionDescriptionContent(JsonUtilities.ConvertSpecialCharacters(_description));

            return SendPostRequest(relativeUrl, version);
        }

        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId, _description);
        }
    }

    public class WildcatChangeVersionDescriptionRequest : WildcatFileVersionRequest
    {
        #region Private fields

        private string _fileId;
        private string _versionId;
        private string _description;

        #endregion

        #region Constructors

        public WildcatChangeVersionDescriptionRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.ChangeFileVersionDescription; } }

        
        #region Public methods

        public bool Execute(string fileId, string versionId, string description)
        {
            _fileId = fileId;
            _versionId = versionId;
            // As with create, the stored description is unescaped, so a resend escapes it once.
            _description = description;

            // The change is a PUT to the base path, with the file and version ids carried in the
            // body instead of the URL.
            var relativeUrl = VersionRequestsUrls.BasePath;
            var content = CreateVersionDescriptionContent(_fileId, _versionId, JsonUtilities.ConvertSpecialCharacters(_description));

            return SendPutRequest(relativeUrl, content);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId, _versionId, _description);
        }

    }

    /// <summary>
    /// Derives from WildcatRequest rather than WildcatFileVersionRequest, so no version is
    /// deserialized from its response.
    /// </summary>
    public class WildcatDeleteFileVersionRequest : WildcatRequest
    {
        private string _versionId;

        #region Constructors

        public WildcatDeleteFileVersionRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.DeleteFileVersion; } }

        
        #region Public methods

        public bool Execute(string versionId)
        {
            _versionId = versionId;
            // The same URL helper that create and list call with a file id is given the version id
            // here.
            var relativeUrl = VersionRequestsUrls.GetFileVersionUrl(versionId);

            return SendDeleteRequest(relativeUrl);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_versionId);
        }
    }

    public class WildcatGetFileVersionListRequest : WildcatRequest
    {
        #region Private fields

        private string _fileId;

        #endregion

        #region Properties

        public override RestRequestType RequestType { get { return RestRequestType.GetVersionList; } } 
        
        #endregion

        #region Constructors

        public WildcatGetFileVersionListRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        /// <summary>
        /// The response is a JSON array; each item is wrapped as a WildcatFileVersion, and an empty
        /// array gives an empty list.
        /// </summary>
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            var versionsDataList = HttpResponseUtilities<System.Collections.Generic.List<JsonFileVersionData>>.Deserialize(httpResponseMessage);
            var versionsList = new System.Collections.Generic.List<WildcatFileVersion>();

            foreach (var versionData in versionsDataList)
            {
                versionsList.Add(new WildcatFileVersion(versionData));
            }

            return versionsList;
        }

        #region Public methods

        public bool Execute(string fileId)
        {
            _fileId = fileId;
            // The version list uses the file's version URL with GET.
            var relativeUrl = VersionRequestsUrls.GetFileVersionUrl(fileId);

            return SendGetRequest(relativeUrl);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId);
        }
    }

    public class WildcatPromoteFileVersionRequest : WildcatRequest
    {
        private string _fileId;
        private string _versionId;

        #region Constructors

        public WildcatPromoteFileVersionRequest(RestRequestCallback callback) : base(callback) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.PromoteFileVersion; } }

        
        #region Public methods

        public bool Execute(string fileId, string versionId)
        {
            _fileId = fileId;
            _versionId = versionId;
            var relativeUrl = VersionRequestsUrls.GetPromoteFileVersionUrl(fileId, versionId);
            // The body is empty, because both ids are carried in the URL.
            var content = HttpContent.CreateEmpty();

            return SendPutRequest(relativeUrl, content);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_fileId, _versionId);
        }

        /// <summary>
        /// Promoting returns the file record rather than a version, so the response is read as file
        /// data.
        /// </summary>
        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            var jsonFileData = HttpResponseUtilities<JsonFileData>.Deserialize(httpResponseMessage);

            return new WildcatFile(jsonFileData);
        }
    }
}
