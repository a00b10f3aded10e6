/*
 * Turns one issue's JSON into a JiraIssue, recursing for the parent and for each linked issue.
 * Built-in values come from "fields", and the description comes from "renderedFields". Edit
 * metadata and transitions are read before the generic field loop so that each stored field can
 * carry its allowed values. Without a "fields" object only the id and key are filled.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    internal static class JiraIssueUtilities
    {
		/// <summary>
		/// jFieldNames maps field ids to display names; when null the issue's own "names" object is
		/// used, and the same argument is passed to nested issues.
		/// </summary>
		internal static JiraIssue Deserialize(JToken jIssue, JObject jFieldNames)
        {
            JiraIssue jiraIssue = new JiraIssue(jIssue["id"]?.ToString(), jIssue["key"]?.ToString());
            JObject jFields = jIssue["fields"] as JObject;
            JObject remoteFields = jFieldNames ?? jIssue["names"] as JObject;
            JObject renderedFields = jIssue["renderedFields"] as JObject;
            if (jFields == null)
            {
                return jiraIssue;
            }
            jiraIssue.Summary = jFields["summary"]?.ToString() ?? string.Empty;
            // The description is taken from the rendered form, not from the raw field value.
            jiraIssue.Description = renderedFields?["description"]?.ToString() ?? string.Empty;
            jiraIssue.Comments = new List<JiraIssueComment>();
            // Only object entries of "comment.comments" become comments; other token types are
            // skipped.
            if (jFields["comment"]?["comments"] is JArray jComments)
            {
                jiraIssue.Comments.AddRange(from JObject c in from c in jComments
                                                              where c is JObject
                                                              select c
                                            select new JiraIssueComment(c));
            }
            // Priority stays at its -1 default when no value can be parsed.
            int? priority = JiraDataUtilities.DeserializePriority(jFields["priority"] as JObject);
            if (priority.HasValue)
            {
                jiraIssue.Priority = priority.Value;
            }
            JObject jAccount = jFields["assignee"] as JObject;
            // An absent or non-object assignee gives an empty account, so Assignee is never null.
            jiraIssue.Assignee = ((jAccount != null) ? JiraAccountUtilities.Deserialize(jAccount) : new JiraAccount());
            JObject jParent = jFields["parent"] as JObject;
            if (jParent != null)
            {
                jiraIssue.Parent = Deserialize(jParent, jFieldNames);
            }
            if (jFields["issuelinks"] is JArray jLinks && jLinks.Any())
            {
                List<JiraIssueLink> linkItems = jLinks.Cast<JObject>().Select(delegate (JObject link)
                {
                    string id = link["id"]?.ToString() ?? string.Empty;
                    string linkName = link["type"]?["name"]?.ToString() ?? string.Empty;
                    string directionName = string.Empty;
                    JiraIssue issue = null;
                    // A link is inward when it has an "inwardIssue" key and outward otherwise; the
                    // matching type wording and issue object are read from that side.
                    JiraIssueLink.DirectionType direction = link.ContainsKey("inwardIssue")
                        ? JiraIssueLink.DirectionType.Inward
                        : JiraIssueLink.DirectionType.Outward;
                    switch (direction)
                    {
                        case JiraIssueLink.DirectionType.Inward:
                            directionName = link["type"]?["inward"].ToString() ?? string.Empty;
                            issue = Deserialize(link["inwardIssue"], jFieldNames);
                            break;
                        case JiraIssueLink.DirectionType.Outward:
                            directionName = link["type"]?["outward"].ToString() ?? string.Empty;
                            issue = Deserialize(link["outwardIssue"], jFieldNames);
                            break;
                    }
                    return new JiraIssueLink
                    {
                        Id = id,
                        Name = linkName,
                        DirectionName = directionName,
                        Direction = direction,
                        LinkedIssue = issue
                    };
                })
                .Where((JiraIssueLink l) => !string.IsNullOrEmpty(l.Id) && l.LinkedIssue != null)
                .ToList();
                jiraIssue.LinkedIssues.AddRange(linkItems);
            }
            if (jIssue["editmeta"] is JObject editMetadata)
            {
                foreach (KeyValuePair<string, JToken> editMetaField in editMetadata["fields"] as JObject)
                {
                    string fieldId = editMetaField.Key;
                    JToken fielValue = editMetaField.Value;
                    JiraFieldEditMetadata jiraFieldEditMetadata = fielValue.ToObject<JiraFieldEditMetadata>();
                    // Allowed values are deserialized as objects first, then each one is handed
                    // the raw JSON element at the same index so it can parse the rest of itself.
                    if (jiraFieldEditMetadata.AllowedValues?.Any() == true)
                    {
                        jiraFieldEditMetadata.AllowedValues.ForEach(delegate (JiraFieldValue value, int index)
                        {
                            JToken valueJson = fielValue["allowedValues"].ElementAtOrDefault(index);
                            if (valueJson != null)
                            {
                                value.ParseValue(valueJson);
                            }
                        });
                    }
                    jiraIssue.EditMetadata.Add(fieldId, jiraFieldEditMetadata);
                }
            }
            if (jIssue["transitions"] is JArray jTransitions)
            {
                // Each transition gets its destination status parsed from the raw "to" object
                // after normal deserialization.
                jiraIssue.Transitions = jTransitions.Select(delegate (JToken j)
                {
                    JiraTransition transition = j.ToObject<JiraTransition>();
                    transition.ToStatus.ParseValue(j["to"]);
                    return transition;
                }).ToList();
            }
            jiraIssue.Fields = new Dictionary<string, JiraField>();
            foreach (KeyValuePair<string, JToken> field in jFields)
            {
                string fieldId = field.Key;
                string fieldName = remoteFields?[fieldId]?.ToString() ?? string.Empty;
                // These ids already map to dedicated properties, so they are kept out of Fields;
                // "status" is not among them and is stored.
                if (fieldId == "id" || fieldId == "summary" || fieldId == "description" || fieldId == "priority" || fieldId == "assignee" || fieldId == "comment" || fieldId == "key" || fieldId == "issuelinks" || fieldId == "parent")
                {
                    continue;
                }
                JToken fieldJson = renderedFields?[fieldId];
                string textRepresentation;
                // An explicit JSON null in renderedFields becomes a null text rather than the
                // empty string its ToString gives; a missing entry is null as well.
                if (fieldJson != null && fieldJson.Type == JTokenType.Null)
                {
                    textRepresentation = null;
                }
                else
                {
                    JToken fieldTextRenderJson = fieldJson;
                    textRepresentation = (fieldTextRenderJson != null) ? fieldTextRenderJson.ToString() : null;
                }
                JiraField jiraField = new JiraField(fieldId, fieldName, field.Value, textRepresentation);
                // Status choices are the destination statuses of the available transitions, the
                // same names BuildTransitionIssueJson later matches.
                if (fieldId == "status")
                {
                    IEnumerable<JiraFieldValue> iEnumerable;
                    if (jiraIssue.Transitions == null)
                    {
                        iEnumerable = null;
                    }
                    else
                    {
                        iEnumerable = jiraIssue.Transitions
                            .Select((JiraTransition t) => t.ToStatus)
                            .Cast<JiraFieldValue>()
                            .ToList();
                    }
                    IEnumerable<JiraFieldValue> allowedValues = iEnumerable;
                    jiraField.AllowedValues = allowedValues ?? Enumerable.Empty<JiraFieldValue>();
                }
                else
                {
                    JiraFieldEditMetadata fieldEditMetadata = null;
                    jiraIssue.EditMetadata?.TryGetValue(fieldId, out fieldEditMetadata);
                    // Fields without edit metadata get an empty allowed-value list instead of
                    // null.
                    jiraField.AllowedValues = fieldEditMetadata?.AllowedValues ?? Enumerable.Empty<JiraFieldValue>();
                }
                jiraIssue.Fields.Add(fieldId, jiraField);
            }
            return jiraIssue;
        }
    }
}
