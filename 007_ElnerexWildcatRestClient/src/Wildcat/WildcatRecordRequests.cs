using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    /// <summary>
    /// Lists the records of one type in a folder: GET api/items?parentId={id}&amp;type={RecordType},
    /// with parentId=null for the top level and showDeleted=true to include deleted records.
    /// </summary>
    public abstract class WildcatGetRecordListRequest<T> : RestRequest<JArray>
    {
        private readonly string _parentId;
        private readonly bool _showDeleted;
        private const string _basePath = "api/items";

        protected WildcatGetRecordListRequest(string parentId, bool showDeleted, RestRequestCallbacks callbacks)
            : base(callbacks)
        {
            _parentId = parentId;
            _showDeleted = showDeleted;
        }

        protected abstract string RecordType { get; }

        protected abstract T CreateRecord(JObject jObject);

        internal override string Url
        {
            get
            {
                var url = new Framework.UrlQueryBuilder(_basePath)
                    .AppendQueryItem("parentId", _parentId, true)
                    .AppendQueryItem("type", RecordType);
                if (_showDeleted)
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

        internal override object ConvertResults(JArray jArray)
        {
            return jArray.JObjectsToList(CreateRecord);
        }
    }

    /// <summary>
    /// PUT api/items/{id} with the new name; the reply is the renamed record.
    /// </summary>
    public abstract class WildcatRenameRecordRequest : RestRequest<JObject>
    {
        private readonly string _recordId;
        private readonly string _newName;
        private const string _basePath = "api/items";

        protected WildcatRenameRecordRequest(string recordId, string newName, RestRequestCallbacks callbacks)
            : base(callbacks)
        {
            _recordId = recordId;
            _newName = newName;
        }

        internal override string Url
        {
            get { return new Framework.UrlQueryBuilder(_basePath).AppendPath(_recordId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        protected override HttpContent CreateContent()
        {
            return HttpContentUtilities.CreateJsonContent(new { name = _newName });
        }
    }

    /// <summary>
    /// Moves or copies one record into another folder, optionally under a new name:
    /// PUT api/items with {"operation", "parentId", "ids", "newFileNames"}. The reply lists the
    /// moved or copied records; the result is the first of them.
    /// </summary>
    public abstract class WildcatMoveRecordRequest<T> : RestRequest<JArray>
    {
        private readonly string _recordId;
        private readonly string _newName;
        private readonly string _newParentId;
        private const string _basePath = "api/items";

        protected WildcatMoveRecordRequest(string recordId, string newName, string newParentId, RestRequestCallbacks callbacks)
            : base(callbacks)
        {
            _recordId = recordId;
            _newName = newName;
            _newParentId = newParentId;
        }

        protected abstract string Operation { get; }

        protected abstract T CreateRecord(JObject jObject);

        internal override string Url
        {
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        protected override HttpContent CreateContent()
        {
            // Without a new name the names list is left out (ignoreDefaults).
            return HttpContentUtilities.CreateJsonContent(new
            {
                operation = Operation,
                parentId = _newParentId,
                ids = new List<string> { _recordId },
                newFileNames = string.IsNullOrEmpty(_newName) ? null : new List<string> { _newName }
            }, true);
        }

        internal override object ConvertResults(JArray jArray)
        {
            return jArray.JObjectsToList(CreateRecord).FirstOrDefault();
        }
    }
}
