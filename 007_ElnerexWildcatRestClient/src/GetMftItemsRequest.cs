/*
 * Fetches MFT gallery items and splits them into categories and maps. Execute stores its arguments
 * so ResendInternal can repeat the same GET. DeserializeResponse fills a fresh RequestResults that
 * is both returned and kept in Results.
 */
using System.Collections.Generic;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	public class GetMftItemsRequest : MftRequest
	{
		private string _galleryType;
		private string _locale;
		private string _parentCategoryRef;
		private string _itemType;

		public GetMftItemsRequest(RestRequestCallback callback) : base(callback)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.GetMftItems; }
		}

		public RequestResults Results { get; internal set; }

		internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
		{
			Results = new RequestResults();

			List<JsonMftData> mftResultsList = HttpResponseUtilities<List<JsonMftData>>.Deserialize(httpResponseMessage);
			// An entry becomes a category if it carries category data, otherwise a map if it
			// carries map data. An entry with both counts only as a category, and an entry with
			// neither is dropped.
			foreach (JsonMftData mftData in mftResultsList) {
				if (mftData.MftCategoryData != null) {
					Results.Categories.Add(new MftCategory(mftData.MftCategoryData));
				}
				else if (mftData.MftMapData != null) {
					Results.Maps.Add(new MftMap(mftData.MftMapData));
				}
			}

			return Results;
		}

		public bool Execute(string galleryType, string locale, string itemType, string parentCategoryRef)
		{
			_galleryType = galleryType;
			_locale = locale;
			_itemType = itemType;
			_parentCategoryRef = parentCategoryRef;

			// The first URL argument is fixed; the other four pass through unchanged.
			string url = MftRequestsUrls.GetItemsUrl("mmwin", galleryType, locale, itemType, parentCategoryRef);
			return SendGetRequest(url);
		}

		internal override bool ResendInternal()
		{
			return Execute(_galleryType, _locale, _itemType, _parentCategoryRef);
		}

		public class RequestResults
		{
			internal RequestResults()
			{
				Categories = new List<MftCategory>();
				Maps = new List<MftMap>();
			}

			public List<MftCategory> Categories { get; internal set; }

			public List<MftMap> Maps { get; internal set; }
		}
	}
}
