/*
 * Describes a field from the site's field list and works out which topic fields it may map to. A
 * built-in field id picks a fixed default from the static table, and the schema type adds further
 * choices. GetTopicFieldOptions puts the default first and removes repeats, so a default that the
 * type also offers appears once.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Elnerex.RemoteData;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// A field of the site (GET field): id, name and the type of its values.
    /// </summary>
    [DataContract]
    public class JiraFieldDescription : JiraItem
    {
        [DataMember(Name = "custom")]
        public bool IsCustom { get; set; }

        [DataMember(Name = "schema")]
        public JiraFieldSchema Schema { get; set; }

        /// <summary>
        /// The topic field a built-in Jira field goes to unless the user chooses another, or null.
        /// </summary>
        public static TopicField? GetBuildInTopicFieldDefault(string fieldId)
        {
            // The null check is needed because Dictionary.TryGetValue throws on a null key. Ids
            // not in the table give null.
            return fieldId != null && c_buildInTopicFieldDefaults.TryGetValue(fieldId, out var topicField) ? topicField : (TopicField?)null;
        }

        /// <summary>
        /// The topic fields this field can be mapped to, the default first.
        /// </summary>
        public IEnumerable<TopicField> GetTopicFieldOptions()
        {
            var options = new List<TopicField>();
            var buildIn = GetBuildInTopicFieldDefault(Id);
            if (buildIn.HasValue)
            {
                options.Add(buildIn.Value);
            }
            // A missing schema or a type not listed here falls to the default case, which offers
            // only PropertyText.
            switch (Schema?.Type)
            {
                case "date":
                    options.AddRange(new[] { TopicField.StartDate, TopicField.DueDate, TopicField.PropertyDate });
                    break;
                case "datetime":
                    options.AddRange(new[] { TopicField.StartDate, TopicField.DueDate, TopicField.PropertyDateTime });
                    break;
                case "number":
                    options.AddRange(new[] { TopicField.PropertyNumber, TopicField.PropertyText });
                    break;
                case "status":
                case "issuetype":
                    options.AddRange(new[] { TopicField.Tag, TopicField.Icon, TopicField.PropertyText });
                    break;
                case "user":
                    options.AddRange(new[] { TopicField.Resource, TopicField.PropertyText });
                    break;
                case "option":
                case "array":
                    options.AddRange(new[] { TopicField.Tag, TopicField.PropertyText });
                    break;
                default:
                    options.Add(TopicField.PropertyText);
                    break;
            }
            // Repeats are removed. For example, "status" has default Tag and its type adds Tag,
            // Icon, PropertyText, giving Tag, Icon, PropertyText. "duedate" gives DueDate,
            // StartDate, PropertyDate.
            return options.Distinct().ToList();
        }

        /// <summary>
        /// Keyed by Jira field id with the default case-sensitive comparison. Both "status" and
        /// "labels" map to Tag.
        /// </summary>
        private static readonly Dictionary<string, TopicField> c_buildInTopicFieldDefaults = new Dictionary<string, TopicField>
        {
            { "summary", TopicField.Text },
            { "description", TopicField.Notes },
            { "comment", TopicField.Comments },
            { "issuekey", TopicField.Hyperlink },
            { "priority", TopicField.Priority },
            { "status", TopicField.Tag },
            { "issuetype", TopicField.Icon },
            { "assignee", TopicField.Resource },
            { "duedate", TopicField.DueDate },
            { "labels", TopicField.Tag },
        };
    }

    /// <summary>
    /// The schema of a site field. Its Type chooses the options in GetTopicFieldOptions.
    /// </summary>
    [DataContract]
    public class JiraFieldSchema
    {
        [DataMember(Name = "type")]
        public string Type { get; set; } = string.Empty;

        [DataMember(Name = "items")]
        public string Items { get; set; } = string.Empty;

        [DataMember(Name = "system")]
        public string System { get; set; } = string.Empty;
    }
}
