/*
 * Defines three requests that act on a single item through the items endpoint: delete, undelete
 * and destroy. A shared base supplies the PUT method, a JSON body holding the item id, and
 * conversion of the reply into lists of succeeded and failed ids. Each subclass only picks the
 * path segment appended to the base path.
 */
using System.Collections.Generic;
using System.Net.Http;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public abstract class WildcatDeleteRecordRequestBase : RestRequest<JObject>
    {
        private readonly string _itemId;
        private const string _basePath = "api/items";

        /// <summary>
        /// Only one item id is held, so each request covers exactly one item.
        /// </summary>
        protected WildcatDeleteRecordRequestBase(string itemId, RestRequestCallbacks callbacks = null) : base(callbacks)
        {
            _itemId = itemId;
        }

        /// <summary>
        /// Exposed so that subclasses build their paths from the same root.
        /// </summary>
        protected string BasePath
        {
            get { return _basePath; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Put; }
        }

        /// <summary>
        /// The body is a JSON array rather than an object. For item id abc it is ["abc"], and the
        /// reply reports outcomes per id.
        /// </summary>
        protected override HttpContent CreateContent()
        {
            return HttpContentUtilities.CreateJsonContent(new List<string>
                                                          { _itemId });
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new DeleteWildcatRecordsResults(jObject);
        }
    }

    public sealed class WildcatDeleteRecordRequest : WildcatDeleteRecordRequestBase
    {
        public WildcatDeleteRecordRequest(string itemId, RestRequestCallbacks callbacks = null)
            : base(itemId, callbacks)
        {
        }

        internal override string Url
        {
            // api/items/delete
            get { return new Framework.UrlQueryBuilder(BasePath).AppendPath("delete"); }
        }
    }

    public sealed class WildcatUndeleteRecordRequest : WildcatDeleteRecordRequestBase
    {
        public WildcatUndeleteRecordRequest(string itemId, RestRequestCallbacks callbacks = null)
            : base(itemId, callbacks)
        {
        }

        internal override string Url
        {
            // api/items/undelete
            get { return new Framework.UrlQueryBuilder(BasePath).AppendPath("undelete"); }
        }
    }

    public sealed class WildcatDestroyRecordRequest : WildcatDeleteRecordRequestBase
    {
        public WildcatDestroyRecordRequest(string itemId, RestRequestCallbacks callbacks = null)
            : base(itemId, callbacks)
        {
        }

        internal override string Url
        {
            // api/items/destroy
            get { return new Framework.UrlQueryBuilder(BasePath).AppendPath("destroy"); }
        }
    }
}
