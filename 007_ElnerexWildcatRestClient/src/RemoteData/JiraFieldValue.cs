using System.Runtime.Serialization;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// An allowed value of a field (a status, priority or option).
    /// </summary>
    [DataContract]
    internal class JiraFieldValue
    {
        [DataMember(Name = "id")]
        internal string Id { get; set; } = string.Empty;

        [DataMember(Name = "name")]
        internal string Name { get; set; } = string.Empty;

        [DataMember(Name = "iconUrl")]
        internal string IconUrl { get; set; } = string.Empty;

        /// <summary>
        /// Takes id, name (or an option's value) and icon from the value's JSON.
        /// </summary>
        internal void ParseValue(JToken json)
        {
            if (!(json is JObject jValue))
            {
                return;
            }
            Id = jValue["id"]?.ToString() ?? Id;
            Name = (jValue["name"] ?? jValue["value"])?.ToString() ?? Name;
            IconUrl = jValue["iconUrl"]?.ToString() ?? IconUrl;
        }
    }

    /// <summary>
    /// A transition of an issue, to the status ToStatus.
    /// </summary>
    [DataContract]
    internal class JiraTransition
    {
        [DataMember(Name = "id")]
        internal string Id { get; set; } = string.Empty;

        [DataMember(Name = "name")]
        internal string Name { get; set; } = string.Empty;

        [DataMember(Name = "to")]
        internal JiraFieldValue ToStatus { get; set; } = new JiraFieldValue();
    }
}
