using System.Linq;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Jira priorities as topic priorities: the topic priority is the priority's id (1 Highest ...
    /// 5 Lowest on a default site).
    /// </summary>
    internal static class JiraDataUtilities
    {
        /// <summary>
        /// The topic priority of an issue's priority object, or null when it has no numeric id.
        /// </summary>
        internal static int? DeserializePriority(JObject jPriority)
        {
            return int.TryParse(jPriority?["id"]?.ToString(), out var priority) ? priority : (int?)null;
        }

        /// <summary>
        /// The update value ({"id": ...}) for a topic priority, or null when the field's allowed
        /// values hold no such priority.
        /// </summary>
        internal static JObject SerializePriorityUpdateField(int priority, JiraFieldEditMetadata editMetadata)
        {
            var value = editMetadata?.AllowedValues?.FirstOrDefault(v => v.Id == priority.ToString());
            return value != null ? new JObject { { "id", value.Id } } : null;
        }
    }
}
