/*
 * Converts a topic JSON object into a JiraIssue plus the ids of the issue fields it changed.
 * TranslateTopic walks the topic's top-level groups, and for each editable field object in an
 * accepted group it dispatches by field id, or by date type, to one of four mappers. Each mapper
 * first checks that the group is one it accepts. It then takes the last entry of the field's
 * "values" array as the current value, writes it onto the shared issue and appends the field id to
 * the shared list.
 */
using Elnerex.IO.Utilities;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Represents the changes to made to the Jira issue as mapped from the topic.
    /// </summary>
    internal class JiraIssueChanges
    {
        /// <summary>
        /// The Jira issue after changes are made.
        /// </summary>
        internal JiraIssue Issue { get; set; }

        /// <summary>
        /// The Jira issue field IDs which changes were made and need to be updated in the issue.
        /// </summary>
        internal IEnumerable<string> FieldIds { get; set; }
    }

    /// <summary>
    /// Maps Jira issue data to topic data
    /// </summary>
    internal static class JiraIssueFieldMapping
    {
        /// <summary>
        /// Builds a fresh issue from the topic's "id" and fills only the fields found in the topic;
        /// groups outside the listed keys, and field objects whose id or type no mapper handles,
        /// are skipped without error.
        /// </summary>
        internal static JiraIssueChanges TranslateTopic(JObject topicObject)
        {
            var issue = new JiraIssue((string)topicObject["id"], null);
            var updatedIssueFieldIds = new List<string>();

            // Enumerating the JObject yields each top-level property name with its token, so the
            // group name reaches the mappers as topicFieldType.
            foreach (var topicField in topicObject)
            {
                switch (topicField.Key)
                {
                    case "tags":
                    case "icons":
                    case "properties":
                    case "priority":
                    case "resources":
                    case "startDate":
                    case "dueDate":
                        // Only process fields with properties and values
                        if (topicField.Value.HasValues && topicField.Value is JArray topicFields)
                        {
                            // Process the editable (not read-only) fields that map to Jira issue fields:
                            // assignee, status, priority and date fields.
                            foreach (var fieldObject in topicFields.Where(j => j is JObject).Cast<JObject>().Where(j => !(j["readOnly"]?.ToObject<bool>() ?? false)))
                            {
                                var type = (string)fieldObject["type"];
                                // The dispatch is on the field's own id, not on the group key, so
                                // a "status" field is mapped whether it sits under "tags", "icons"
                                // or "properties"; each mapper then rejects groups it does not
                                // accept, adding no id in that case.
                                switch ((string)fieldObject["id"])
                                {
                                    case "assignee":
                                        MapToAssignee(fieldObject, topicField.Key, issue, updatedIssueFieldIds);
                                        break;
                                    case "status":
                                        MapToStatus(fieldObject, topicField.Key, issue, updatedIssueFieldIds);
                                        break;
                                    case "priority":
                                        MapToPriority(fieldObject, topicField.Key, issue, updatedIssueFieldIds);
                                        break;
                                    default:
                                        // Any other id counts as a date field only when its type
                                        // is "date" or "datetime"; fields of other types are
                                        // ignored.
                                        if (type == "date" || type == "datetime")
                                        {
                                            MapToDate(fieldObject, topicField.Key, issue, updatedIssueFieldIds);
                                        }
                                        break;
                                }
                            }
                        }
                        break;
                    default:
                        break;
                }
            }

            // The same field id can be mapped from more than one group, with the later group
            // overwriting the earlier value on the issue; Distinct keeps each id once, in order of
            // first appearance.
            return new JiraIssueChanges { Issue = issue, FieldIds = updatedIssueFieldIds.Distinct().ToList() };
        }

        /// <summary>
        /// Sets the assignee from the "resources" group only; since the dispatcher calls it only
        /// for id "assignee", that is the id it records.
        /// </summary>
        private static void MapToAssignee(JObject topicField, string topicFieldType, JiraIssue issue, IList<string> issueFieldIds)
        {
            if (topicFieldType != "resources")
                return;

            // There are no options for the resource fields, just one value
            if (!(topicField["values"] is JArray options))
                return;

            // Only use the last value as the current value
            var value = options.LastOrDefault();
            // An empty values array yields null here, and the assignee is replaced by a new
            // JiraAccount with no Id or Name assigned, which still counts as a change.
            if (value != null)
            {
                issue.Assignee = new JiraAccount
                {
                    Id = (string)value["id"],
                    Name = (string)value["name"]
                };
            }
            else
            {
                issue.Assignee = new JiraAccount();
            }

            var id = (string)topicField["id"];
            issueFieldIds.Add(id);
        }

        /// <summary>
        /// Builds a JiraField from the "tags", "icons" or "properties" groups and stores it in the
        /// issue's Fields under the field id.
        /// </summary>
        private static void MapToStatus(JObject topicField, string topicFieldType, JiraIssue issue, IList<string> issueFieldIds)
        {
            if (topicFieldType != "tags" && topicFieldType != "icons" && topicFieldType != "properties")
                return;

            // There are no options for the fields, just one value
            if (!(topicField["values"] is JArray options))
                return;

            var fieldId = (string)topicField["id"];
            // A field without a "name" is labelled by its id instead.
            var name = (string)topicField["name"] ?? fieldId;

            var issueField = new JiraField(fieldId, name);

            // Only use the last value as the current value
            var value = options.LastOrDefault();
            if (value != null)
            {
                switch (topicFieldType)
                {
                    case "tags":
                    case "properties":
                        // A plain value is used directly, otherwise the object's "text" property;
                        // for values ["Open", "Done"] the result is "Done", and an object without
                        // "text" gives an empty string.
                        issueField.Value = (value is JValue v ? v : (value as JObject)?["text"])?.ToString() ?? string.Empty;
                        break;
                    case "icons":

                        // Icon entries are read as objects with "text" and "url"; a plain value
                        // gives null for both.
                        issueField.Value = (string)(value as JObject)?["text"];
                        issueField.IconUrl = (value as JObject)?["url"]?.ToString();
                        break;
                    default:
                        break;
                }
            }
            else
            {
                // An empty values array clears both Value and IconUrl to empty strings rather than
                // leaving them unset.
                issueField.Value = string.Empty;
                issueField.IconUrl = string.Empty;
            }

            // The indexer replaces any field already stored under this id by an earlier group.
            issue.Fields[fieldId] = issueField;
            issueFieldIds.Add(fieldId);
        }

        /// <summary>
        /// Reads the priority from the "priority" or "properties" groups; since it is dispatched
        /// only for id "priority", that is the id it records.
        /// </summary>
        private static void MapToPriority(JObject topicField, string topicFieldType, JiraIssue issue, IList<string> issueFieldIds)
        {
            if (topicFieldType != "priority" && topicFieldType != "properties")
                return;

            if (!(topicField["values"] is JArray options))
                return;

            var value = options.LastOrDefault();
            if (value != null)
            {
                var priority = 0;
                var property = string.Empty;

                // The priority may be stored as an integer or as an integer string
                if (value.TryToObject(out priority) || (value.TryToObject(out property) && int.TryParse(property, out priority)))
                {
                    // For example 3 or "3" both set Priority to 3, while "high" passes neither
                    // check and leaves Priority as it was.
                    issue.Priority = priority;
                }
            }
            else
            {
                // An empty values array resets the priority to 0.
                issue.Priority = 0;
            }

            // The id is recorded even when the value could not be read as an integer.
            var id = (string)topicField["id"];
            issueFieldIds.Add(id);
        }

        /// <summary>
        /// Reads a date or datetime field from the "startDate", "dueDate" or "properties" groups
        /// into a JiraField keyed by field id.
        /// </summary>
        private static void MapToDate(JObject topicField, string topicFieldType, JiraIssue issue, IList<string> issueFieldIds)
        {
            if (topicFieldType != "startDate" && topicFieldType != "dueDate" && topicFieldType != "properties")
                return;

            if (!(topicField["values"] is JArray options))
                return;

            var fieldId = (string)topicField["id"];
            var name = (string)topicField["name"] ?? fieldId;
            // The field's declared type decides below whether the time of day is kept.
            var type = (string)topicField["type"];

            var issueField = new JiraField(fieldId, name);

            var value = options.LastOrDefault();
            if (value != null && (topicFieldType == "startDate" || topicFieldType == "dueDate" || topicFieldType == "properties"))
            {
                // The date may be a plain value or sit in the "text" property of an object entry.
                var date = (value as JValue ?? (value as JObject)?["text"] as JValue);
                if (date.TryValue(out DateTime newDate))
                {
                    switch (type)
                    {
                        case "date":
                            // For a "date" field the time is dropped, so a value at 14:30 is
                            // stored as midnight of the same day; "datetime" keeps it whole.
                            issueField.Value = newDate.Date;
                            break;
                        case "datetime":
                            issueField.Value = newDate;
                            break;
                        default:
                            break;
                    }
                }
            }
            else
                issueField.Value = null;

            // The field is stored and its id recorded even when parsing failed, in which case its
            // Value was not assigned here.
            issue.Fields[fieldId] = issueField;
            issueFieldIds.Add(fieldId);
        }
    }
}
