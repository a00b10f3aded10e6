using System.Runtime.Serialization;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// A Jira user. Id is the Cloud accountId or the Data Center key; Name is the Data Center user
    /// name, or the display name on Cloud, which has no user names.
    /// </summary>
    [DataContract]
    public class JiraAccount : JiraItem
    {
        [DataMember(Name = "displayName")]
        public string DisplayName { get; set; } = string.Empty;

        [DataMember(Name = "email")]
        public string Email { get; set; } = string.Empty;
    }

    internal static class JiraAccountUtilities
    {
        internal static JiraAccount Deserialize(JObject jAccount)
        {
            var displayName = jAccount["displayName"]?.ToString() ?? string.Empty;
            return new JiraAccount
            {
                Id = (jAccount["accountId"] ?? jAccount["key"])?.ToString() ?? string.Empty,
                Name = jAccount["name"]?.ToString() ?? displayName,
                DisplayName = displayName,
                Email = jAccount["emailAddress"]?.ToString() ?? string.Empty,
            };
        }
    }
}
