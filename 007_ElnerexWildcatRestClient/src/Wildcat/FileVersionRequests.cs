/*
 * Builds three requests for a file's versions under the version path: creating a version with a
 * description, changing an existing version's description, and deleting a version. The first two
 * send JSON bodies and read the reply into a file version record; the delete sends no body and
 * converts no result. Create puts the file id in the path, while the change request sends both ids
 * in its body against the bare path.
 */
using System;
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public sealed class WildcatCreateFileVersionRequest : RestRequest<JObject>
    {
        private readonly string _fileId;
        private readonly string _description;
        private const string _basePath = "api/items/version";

        public WildcatCreateFileVersionRequest(string fileId, string description, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _fileId = fileId;
            // Sent as given: the JSON serializer escapes backslashes and quotes itself.
            _description = description;
        }

        /// <summary>
        /// For file id 42 this yields api/items/version/42.
        /// </summary>
        internal override string Url
        {
            get { return new UrlQueryBuilder(_basePath).AppendPath(_fileId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Post; }
        }

        /// <summary>
        /// Only the description travels in the body; the file it applies to comes from the path.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            return HttpContentUtilities.CreateJsonContent(new
                                                          {
                                                              description = _description
                                                          });
        }

        /// <summary>
        /// The reply is read as the new version, including its number, creator and creation date.
        /// </summary>
        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFileVersion(jObject);
        }
    }

    public sealed class WildcatChangeVersionDescriptionRequest : RestRequest<JObject>
    {
        private readonly string _fileId;
        private readonly string _versionId;
        private readonly string _description;
        private const string _basePath = "api/items/version";

        public WildcatChangeVersionDescriptionRequest(string fileId, string versionId, string description, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _fileId = fileId;
            _versionId = versionId;
            _description = description;
        }

        internal override string Url
        {
            // PUT api/items/version
            // { "fileId": "...", "versionId": "...", "description": "..." }
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        /// <summary>
        /// The file id and version id both go in the body, since this request's path has no id
        /// segment.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            return HttpContentUtilities.CreateJsonContent(new
                                                          {
                fileId = _fileId,
                versionId = _versionId,
                description = _description
            });
        }

        /// <summary>
        /// The reply is read as the updated version record.
        /// </summary>
        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatFileVersion(jObject);
        }
    }

    public sealed class WildcatDeleteFileVersionRequest : RestRequest
    {
        private readonly string _versionId;
        private const string _basePath = "api/items/version";

        /// <summary>
        /// Only the version id is needed to delete; no file id is sent.
        /// </summary>
        public WildcatDeleteFileVersionRequest(string versionId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _versionId = versionId;
        }

        internal override string Url
        {
            // delete api/items/version/${versionId}
            get { return new UrlQueryBuilder(_basePath).AppendPath(_versionId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Delete; }
        }
    }
}
