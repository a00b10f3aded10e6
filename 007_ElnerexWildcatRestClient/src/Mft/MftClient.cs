/*
 * Lists and downloads gallery items on top of the RestClient and RestRequest bases. MftClient has
 * one instance, reached through GetRestClient, and Initialize passes a base URL to its base.
 * GetMftItemsRequest builds the "items" query, and its JArray answer is sorted into categories and
 * maps by each entry's itemType, each parsed from its JSON fields by an MftItem subclass
 * constructor. The two download requests build a URL under an item reference and hand the response
 * content to FileDownloader to write to a file.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Mft
{
    public sealed class MftClient : RestClient
    {
        /// <summary>
        /// The private constructor leaves the static _mftClient, returned by GetRestClient, as the
        /// only instance.
        /// </summary>
        private MftClient()
        {
        }

        public static MftClient GetRestClient()
        {
            return _mftClient;
        }

        public void Initialize(string baseUrl)
        {
            base.Initialize(baseUrl);
        }

        private static readonly MftClient _mftClient = new MftClient();
    }

    public abstract class MftItem
    {
        public string ItemRef { get; private set; }
        public string Name { get; private set; }
        public string ItemType { get; private set; }

        /// <summary>
        /// Missing keys give null, because casting a null JToken to string yields null; jObject
        /// itself must not be null.
        /// </summary>
        protected MftItem(JObject jObject)
        {
            ItemRef = (string) jObject["itemRef"];
            Name = (string) jObject["name"];
            ItemType = (string) jObject["itemType"];
        }

        public abstract string IconUrl { get; }
    }

    public class MftMap : MftItem
    {
        public List<string> Categories { get; private set; }
        public string Description { get; private set; }
        public string MMapUrl { get; private set; }
        public string PreviewImageUrl { get; private set; }
        public string ThumbnailImageUrl { get; private set; }
        public string Language { get; private set; }
        public string Rating { get; private set; }
        public string CreatedBy { get; private set; }
        public System.DateTime CreatedDate { get; private set; }
        public System.DateTime LastUpdatedDate { get; private set; }

        internal MftMap(JObject jObject) : base(jObject)
        {
            Description = (string) jObject["description"];
            MMapUrl = (string) jObject["mMapUrl"];
            PreviewImageUrl = (string) jObject["previewImageUrl"];
            ThumbnailImageUrl = (string) jObject["thumbnailImageUrl"];
            Language = (string) jObject["language"];
            CreatedBy = (string) jObject["createdBy"];
            // Both dates must be integer millisecond timestamps; null, a missing key or another
            // type throws InvalidDataException from ToDateTime, so one bad entry fails the whole
            // results list.
            CreatedDate = jObject["createdDate"].ToDateTime();
            LastUpdatedDate = jObject["lastUpdateDate"].ToDateTime();
            // Rating is kept as text: a missing or JSON null rating becomes an empty string, and
            // any other value its ToString form, e.g. the number 4 gives "4".
            var ratingValue = jObject["rating"] as JValue;
            if ((ratingValue == null) || (ratingValue.Value == null))
            {
                Rating = string.Empty;
            }
            else
            {
                Rating = ratingValue.ToString();
            }
            // A missing or non-array categories value gives an empty list rather than null.
            Categories = jObject.JTokensToList<string>("categories");
        }

        /// <summary>
        /// Maps use their thumbnail as the icon, while categories use their own icon URL.
        /// </summary>
        public override string IconUrl => ThumbnailImageUrl;
    }

    public class MftCategory : MftItem
    {
        public string ParentCategoryItemRef { get; private set; }
        public string CategoryIconUrl { get; private set; }

        internal MftCategory(JObject jObject) : base(jObject)
        {
            ParentCategoryItemRef = (string) jObject["parentCategoryItemRef"];
            CategoryIconUrl = (string) jObject["categoryIconUrl"];
        }

        public override string IconUrl => CategoryIconUrl;
    }

    public class GetMftItemsResuls
    {
        public List<MftCategory> Categories { get; private set; }
        public List<MftMap> Maps { get; private set; }

        /// <summary>
        /// Entries whose itemType is missing or is neither CATEGORY nor MAP are skipped, and each
        /// list keeps the array's order.
        /// </summary>
        internal GetMftItemsResuls(JArray jArray)
        {
            Categories = new List<MftCategory>();
            Maps = new List<MftMap>();
            foreach (var token in jArray)
            {
                // The match is exact and case-sensitive.
                var itemType = (string) token["itemType"];
                if (itemType == "CATEGORY")
                {
                    Categories.Add(new MftCategory(token as JObject));
                }
                else if (itemType == "MAP")
                {
                    Maps.Add(new MftMap(token as JObject));
                }
            }
        }
    }

    public sealed class GetMftItemsRequest : RestRequest<JArray>
    {
        private readonly string _galleryType;
        private readonly string _locale;
        private readonly string _parentCategoryRef;
        private readonly string _itemType;

        public GetMftItemsRequest(string galleryType, string locale, string itemType, string parentCategoryRef, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _galleryType = galleryType;
            _locale = locale;
            _itemType = itemType;
            _parentCategoryRef = parentCategoryRef;
        }

        internal override string Url
        {
            get
            {
                // productType always comes first and so takes the "?"; each filter is added only
                // when non-empty, e.g. locale "en" and itemType "MAP" give
                // "items?productType=mmwin&locale=en&itemType=MAP". Values are not escaped.
                var urlQueryBuilder = new Framework.UrlQueryBuilder("items")
                                      .AppendQueryItem("productType", "mmwin");
                if (!string.IsNullOrEmpty(_galleryType))
                {
                    urlQueryBuilder.AppendQueryItem("galleryType", _galleryType);
                }
                if (!string.IsNullOrEmpty(_locale))
                {
                    urlQueryBuilder.AppendQueryItem("locale", _locale);
                }
                if (!string.IsNullOrEmpty(_itemType))
                {
                    urlQueryBuilder.AppendQueryItem("itemType", _itemType);
                }
                if (!string.IsNullOrEmpty(_parentCategoryRef))
                {
                    // The parent category reference is sent under the itemRef name.
                    urlQueryBuilder.AppendQueryItem("itemRef", _parentCategoryRef);
                }
                return urlQueryBuilder.Url;
            }
        }

        internal override HttpMethod HttpMethod => HttpMethod.Get;

        /// <summary>
        /// The JArray answer is returned as a GetMftItemsResuls, typed as object.
        /// </summary>
        internal override object ConvertResults(JArray jArray)
        {
            return new GetMftItemsResuls(jArray);
        }
    }

    public sealed class DownloadMftMapRequest : RestRequest
    {
        private readonly string _itemRef;
        private readonly string _filePath;

        private readonly FileDownloader _fileDownloader = new FileDownloader();

        public DownloadMftMapRequest(string itemRef, string filePath, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _filePath = filePath;
            _itemRef = itemRef;
        }

        /// <summary>
        /// The implicit conversion turns the builder into its string, so item reference "abc" gives
        /// "abc/contents".
        /// </summary>
        internal override string Url => new Framework.UrlQueryBuilder(_itemRef).AppendPath("contents");

        internal override HttpMethod HttpMethod => HttpMethod.Get;

        /// <summary>
        /// Passes the response content and the target path to FileDownloader, whose task is this
        /// request's result.
        /// </summary>
        protected override Task<object> ProcessResponseAsync()
        {
            return _fileDownloader.DownloadAsync(Response.Content, _filePath);
        }
    }

    public sealed class DownloadMftImageRequest : RestRequest
    {
        private readonly string _itemRef;
        private readonly string _imageType;
        private readonly string _filePath;

        private readonly FileDownloader _fileDownloader = new FileDownloader();

        public DownloadMftImageRequest(string itemRef, string imageType, string filePath, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _itemRef = itemRef;
            _imageType = imageType;
            _filePath = filePath;
        }

        /// <summary>
        /// Reference "abc" with image type "thumb" gives "abc/image?imageType=thumb"; a null image
        /// type leaves "imageType=" with nothing after it.
        /// </summary>
        internal override string Url => new Framework.UrlQueryBuilder(_itemRef).AppendPath("image")
                                                                                 .AppendQueryItem("imageType", _imageType);

        internal override HttpMethod HttpMethod => HttpMethod.Get;

        protected override Task<object> ProcessResponseAsync()
        {
            return _fileDownloader.DownloadAsync(Response.Content, _filePath);
        }
    }
}
