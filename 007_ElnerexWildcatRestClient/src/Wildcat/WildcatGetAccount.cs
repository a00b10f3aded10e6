/*
 * Fetches one account by id from the api/accounts endpoint and turns the JSON reply into a
 * WildcatAccount. The request class supplies the address and method, and its ConvertResults passes
 * the parsed object to WildcatAccount's internal constructor. WildcatAccount also carries data
 * contract attributes, so it can be saved and reloaded with SerializationUtilities.
 */
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using Elnerex.Wildcat.RestClient.Extensions;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    [DataContract]
    public class WildcatAccount
    {
        public WildcatAccount() { }

        internal WildcatAccount(JObject jObject)
        {
            // Explicit string casts return null for missing or null fields, so absent values leave
            // the properties null instead of throwing.
            AccountRefId = (string)jObject["accountRefId"];
            AccountName = (string)jObject["accountName"];
            Description = (string)jObject["description"];
            AccountType = (string)jObject["accountType"];
            OwnerEmail = (string)jObject["ownerEmail"];
            AccountStatus = (string)jObject["accountStatus"];
            AccountRole = (string)jObject["role"];

            ExpiryDate = null;
            JValue expiryDate = jObject["expiryDate"] as JValue;
            if (expiryDate != null && expiryDate.Value != null)
            {
                ExpiryDate = expiryDate.ToDateTime();
                // DateTime.MaxValue from the server is treated like a missing expiry date and
                // becomes null.
                if (ExpiryDate.Equals(DateTime.MaxValue))
                {
                    ExpiryDate = null;
                }
            }
        }

        [DataMember]
        public string AccountRefId { get; set; }

        [DataMember]
        public string AccountName { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string AccountType { get; set; }

        [DataMember]
        public string OwnerEmail { get; set; }

        [DataMember]
        public string AccountStatus { get; set; }

        [DataMember]
        public DateTime? ExpiryDate { get; set; }

        /// <summary>
        /// AccountRole has no DataMember attribute, so data contract serialization skips it and it
        /// stays null after a reload.
        /// </summary>
        public string AccountRole { get; private set; }
    }

    public sealed class WildcatGetAccountRequest : RestRequest<JObject>
    {
        private readonly string _accountId;

        public WildcatGetAccountRequest(string accountId, RestRequestCallbacks callbacks = null)
            : base(callbacks)
        {
            _accountId = accountId;
        }

        #region Private Members

        private const string _basePath = "api/accounts";

        #endregion

        #region RestRequest<T> Members

        internal override string Url
        {
            get { return new UrlQueryBuilder(_basePath).AppendPath(_accountId).Url; }
        }

        internal override HttpMethod HttpMethod
        {
            get { return HttpMethod.Get; }
        }

        /// <summary>
        /// The result is typed as object, so callers must cast it to WildcatAccount.
        /// </summary>
        internal override object ConvertResults(JObject jObject)
        {
            return new WildcatAccount(jObject);
        }

        #endregion

    }
}
