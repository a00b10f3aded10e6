/*
 * Reads the connect reply into a user, the session id and a map from each account to its role. The
 * user is built from the whole reply object, and each entry of the accounts array becomes one
 * account key.
 */
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatConnectResponseData
    {
        internal WildcatConnectResponseData(JObject jObject)
        {
            Accounts = new Dictionary<WildcatAccount, string>();
            User = new WildcatUser(jObject);
            MjSessionId = (string) jObject["mjSessionId"];

            foreach (var jAccount in (JArray) jObject["accounts"])
            {
                var account = new WildcatAccount(jAccount as JObject);
                Accounts.Add(account, account.AccountRole);
            }
        }

        public string MjSessionId { get; private set; }
        public WildcatUser User { get; private set; }
        public Dictionary<WildcatAccount, string> Accounts { get; private set; }
    }
}
