/*
 * Requests subscription details for a product from api/subscription, passing the product GUID as
 * the productGuid query item. ConvertResults passes the parsed JSON reply to the
 * GetSubscriptionInfoResults constructor, which reads each field once.
 */
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using System.Collections.Generic;
using Elnerex.Wildcat.RestClient.Extensions;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class GetSubscriptionInfoResults
    {
        public DateTime? ExpiryDate { get; private set; }

        public bool Trial { get; private set; }

        public List<string> ProductTypes { get; private set; }

        public int GracePeriod { get; private set; }

        public string Status { get; private set; }

        internal GetSubscriptionInfoResults(JObject jObject)
        {
            // The bool and int casts throw if trial or gracePeriod is missing or null, whereas
            // expiryDate and productTypes tolerate being absent.
            Trial = (bool)jObject["trial"];

            JValue expiryDate = jObject["expiryDate"] as JValue;
            if (expiryDate != null && expiryDate.Value != null)
            {
                ExpiryDate = expiryDate.ToDateTime();
                // DateTime.MaxValue is treated like a missing expiry date and becomes null.
                if (ExpiryDate.Equals(DateTime.MaxValue))
                {
                    ExpiryDate = null;
                }
            }

            JArray productTypes = jObject["productTypes"] as JArray;
            // A missing or non-array productTypes yields an empty list; otherwise each element is
            // converted to a string, so ["A","B"] gives two entries.
            ProductTypes = (productTypes == null ? new List<string>() : productTypes.Values<string>().ToList());

            GracePeriod = (int)jObject["gracePeriod"];
            Status = (string)jObject["status"];
        }
    }

    /// <summary>
    /// A request to get license information from Wildcat Cloud
    /// </summary>
    public sealed class GetSubscriptionInfoRequest : RestRequest<JObject>
    {
        private readonly string _productGuid;

        public GetSubscriptionInfoRequest(string productGuid, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _productGuid = productGuid;
        }

        #region Private Members

        private const string _basePath = "api/subscription";

        #endregion

        #region RestRequest<T> Members

        internal override string Url
        {
            get
            {
                UrlQueryBuilder urlBuilder = new UrlQueryBuilder(_basePath);
                // The GUID is added as a query item rather than as a path segment.
                urlBuilder.AppendQueryItem("productGuid", _productGuid);
                return urlBuilder.Url;
            }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        internal override object ConvertResults(JObject jObject)
        {
            return new GetSubscriptionInfoResults(jObject);
        }

        #endregion

    }
}
