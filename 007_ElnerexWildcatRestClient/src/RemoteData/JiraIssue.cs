/*
 * Holds one remote issue's data and builds request bodies by comparing an original issue against
 * an edited copy of it. BuildUpdateIssueJson checks summary, priority, assignee and each entry of
 * the edited copy's Fields. It emits a change only when the original's edit metadata has an entry
 * for that field and connection type. Scalar changes go under "fields", and array values become
 * add/remove operations under "update". BuildTransitionIssueJson compares the two "status" fields
 * and picks a matching transition from the original's Transitions. Both methods return an empty
 * JObject when nothing changed, and both read metadata and transitions from the original issue,
 * never from the edited one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Represents a remote Jira issue.
    /// </summary>
    internal class JiraIssue
    {
        #region Properties

        internal string Id { get; set; }

        internal string Key { get; set; }

        internal string? Summary { get; set; }

        internal string? Description { get; set; }

        /// <summary>
        /// Stays -1 unless deserialization finds a priority, so -1 means no priority was read.
        /// </summary>
        internal int Priority { get; set; } = -1;

        internal List<JiraIssueComment> Comments { get; set; } = new List<JiraIssueComment>();

        internal List<JiraIssueLink> LinkedIssues { get; set; } = new List<JiraIssueLink>();

        /// <summary>
        /// Starts as an empty account so the assignee comparison in BuildUpdateIssueJson can read
        /// Name without a null check.
        /// </summary>
        internal JiraAccount Assignee { get; set; } = new JiraAccount();

        internal JiraIssue? Parent { get; set; }

        /// <summary>
        /// Keyed by field id; Deserialize leaves out the fields that have their own properties
        /// here, such as summary, priority and assignee.
        /// </summary>
        internal Dictionary<string, JiraField> Fields { get; set; } = new Dictionary<string, JiraField>();

        /// <summary>
        /// Keyed by field id; only the original issue's copy is consulted when building an update,
        /// so a field missing here is never sent.
        /// </summary>
        internal Dictionary<string, JiraFieldEditMetadata> EditMetadata { get; set; } = new Dictionary<string, JiraFieldEditMetadata>();

        internal List<JiraTransition> Transitions { get; set; } = new List<JiraTransition>();
        #endregion

        #region Constructor

        /// <summary>
        /// Null id or key become empty strings, so both properties start non-null.
        /// </summary>
        internal JiraIssue(string id, string key = null)
        {
            Id = id ?? String.Empty;
            Key = key ?? String.Empty;
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Both issues must be non-null; editing rights and stored field metadata come from
        /// originalIssue, new values from updatedIssue.
        /// </summary>
        internal static JObject BuildUpdateIssueJson(JiraIssue originalIssue, JiraIssue updatedIssue, EmjRemoteConnectionType connectionType)
        {
            // A null metadata map is treated as empty, which makes every field look non-editable
            // and yields an empty result.
            var editFields = originalIssue.EditMetadata?.Values ?? Enumerable.Empty<JiraFieldEditMetadata>();
            var jFields = new JObject();

            var jUpdate = new JObject();
            var jIssue = new JObject
            {
                { "fields", jFields },
                { "update", jUpdate }
            };
            // Set whenever any change is written; the request is replaced by an empty object at
            // the end when this stays false.
            bool updatedIssueData = false;

            // Summary field
            if (originalIssue.Summary != updatedIssue.Summary &&
                editFields.HasFieldEditMeta("summary", connectionType)) 
            {
                jFields["summary"] = updatedIssue.Summary;
                updatedIssueData = true;
            }

            // Priority field
            if (originalIssue.Priority != updatedIssue.Priority && 
                editFields.HasFieldEditMeta("priority", connectionType))
            {

                // The priority number is mapped through the field's edit metadata; a null result
                // means the number matched no usable value.
                JObject? jUpdateValue = JiraDataUtilities.SerializePriorityUpdateField(updatedIssue.Priority, editFields.FirtsOrDefaultFieldEditMeta("priority", connectionType));
                if (jUpdateValue == null)
                {
                    // A priority of 0 raises a separate error message from other unmapped numbers;
                    // both abort the whole update.
                    if (updatedIssue.Priority == 0)
                        throw new ArgumentException(Resources.ErrorJiraInvalidNonPriority);
                    else
                        throw new ArgumentException(Resources.ErrorJiraInvalidPriorityValue);
                }

                jFields["priority"] = jUpdateValue;
                updatedIssueData = true;
            }

            // Asignee field
            if (originalIssue.Assignee.Name != updatedIssue.Assignee.Name &&
                editFields.HasFieldEditMeta("assignee", connectionType))
            {
                // A change is detected by Name alone. With an Id, Cloud gets {"accountId": Id} and
                // on-premises gets {"key": Id, "name": Name}. Without one, Cloud falls back to
                // displayName and on-premises to name. Any other connection type leaves this null,
                // so no assignee is written.
                JToken? jAssignee = null;
                if (!String.IsNullOrEmpty(updatedIssue.Assignee.Id))
                {
                    // On-Premises and Cloud servers have slightly different requirements when identifying assignee role in the json
                    switch (connectionType)
                    {
                        case EmjRemoteConnectionType.Cloud:
                            jAssignee = new JObject
                            {
                                {"accountId", updatedIssue.Assignee.Id}
                            };
                            break;
                        case EmjRemoteConnectionType.OnPremises:
                            jAssignee = new JObject
                            {
                                {"key", updatedIssue.Assignee.Id},
                                {"name", updatedIssue.Assignee.Name }
                            };
                            break;
                    }
                }
                else
                {
                    switch (connectionType)
                    {
                        case EmjRemoteConnectionType.Cloud:
                            jAssignee = new JObject
                            {
                                { "displayName", updatedIssue.Assignee.DisplayName }
                            };
                            break;
                        case EmjRemoteConnectionType.OnPremises:
                            jAssignee = new JObject
                            {
                                { "name", updatedIssue.Assignee.Name }
                            };
                            break;
                    }
                }

                if (jAssignee != null)
                {
                    jFields["assignee"] = jAssignee;
                    updatedIssueData = true;
                }                
            }
            
            // Additional fields
            foreach(var kvp in updatedIssue.Fields)
            {
                // The lookup uses the field's own Id rather than the dictionary key.
                JiraField field = kvp.Value;
                string fieldId = field.Id;
                if (editFields.FirtsOrDefaultFieldEditMeta(fieldId, connectionType) != null)
                {
                    // originalField stays null when the original issue had no such field; the
                    // branches below then treat all its old values as absent.
                    originalIssue.Fields.TryGetValue(fieldId, out JiraField? originalField);
                    // Array values are diffed as text. Original ["a","b"] and updated ["b","c"]
                    // give [{"remove":{"name":"a"}},{"add":{"name":"c"}}]: matched values are
                    // struck off the updated list, old leftovers become removes, new leftovers
                    // become adds.
                    if (field.Value is JArray jAddedRemovedArray)
                    {
                        JArray jArrayFieldValue = new JArray();
                        List<string> originalMapFieldValues = originalField?.GetTextValues() ?? new List<string>();
                        List<string> fieldMapFieldValues = field.GetTextValues();

                        foreach (string originalValue in originalMapFieldValues)
                        {
                            // Already exists, nothing to do.
                            if (fieldMapFieldValues.Contains(originalValue))
                                fieldMapFieldValues.Remove(originalValue);
                            else
                            {
                                JObject jRemoveObject = new JObject
                                {
                                    { "remove", new JObject
                                        {
                                            { "name", originalValue }
                                        }
                                    }
                                };
                                jArrayFieldValue.Add(jRemoveObject);
                                updatedIssueData = true;
                            }
                        }

                        foreach (var fieldValue in fieldMapFieldValues)
                        {
                            JObject jAddObject = new JObject
                            {
                                { "add", new JObject { { "name", fieldValue } } }
                            };
                            jArrayFieldValue.Add(jAddObject);
                            updatedIssueData = true;
                        }

                        // An unchanged array produces no entry, so the "update" object gets a key
                        // only for fields whose values differ.
                        if(jArrayFieldValue.Any())
                            jUpdate[fieldId] = jArrayFieldValue;
                    }
                    else
                    {
                        // Check if this is a change in value.
                        if (((originalField?.Value != null) != (field.Value != null)) ||
                            ((field.Value != null) && (field.Value.ToString() != originalField.Value.ToString())))
                        {
                            // Set field
                            if (!string.IsNullOrEmpty(originalField?.ValueFieldName))
                            {
                                var jFieldValue = new JObject
                                {
                                    { originalField.ValueFieldName, field.Value }
                                };
                                jFields[fieldId] = jFieldValue;
                            }
                            else
                            {
                                jFields[fieldId] = field.Value;
                            }
                            updatedIssueData = true;
                        }
                    }
                }
            }

            // An empty object signals callers that no update request is needed.
            if (!updatedIssueData) // if nothing really changed, dont say we did.
                jIssue = new JObject();

            return jIssue;
        }

        /// <summary>
        /// Produces {"fields":{}, "update":{}, "transition":{"id": ...}} when the status name
        /// changed, or an empty object otherwise.
        /// </summary>
        internal static JObject BuildTransitionIssueJson(JiraIssue originalIssue, JiraIssue updatedIssue, EmjRemoteConnectionType connectionType)
        {
            IEnumerable<JiraTransition> transitions = originalIssue.Transitions ?? Enumerable.Empty<JiraTransition>();

            var jTransition = new JObject
            {
                { "fields", new JObject() },
                { "update", new JObject() },
                { "transition", new JObject() }
            };
            bool updatedIssueStatus = false;

            // Status Field
            if (originalIssue.Fields.TryGetValue("status", out var field) && updatedIssue.Fields.TryGetValue("status", out var updatedField))
            {
                var currentStatusName = field.Value.ToString(); // status
                var updatedStatusName = updatedField.Value.ToString(); // status.verb
                if (currentStatusName != updatedStatusName)
                {
                    // if the names of status' are different we need to look up the transition id to transition the issue.
                    JiraTransition transition = transitions.FirstOrDefault(t => t.ToStatus.Name.Equals(updatedStatusName, StringComparison.CurrentCultureIgnoreCase));
                    if (transition != null)
                    {
                        jTransition["transition"]["id"] = (JToken)transition.Id;
                        updatedIssueStatus = true;
                    }
                    else
                    {
                        // A status change with no matching transition aborts with an error naming
                        // the issue key and the requested status.
                        throw new InvalidOperationException(String.Format(Resources.ErrorJiraNoTransactionToStatusFormat, originalIssue.Key, updatedStatusName));
                    }
                }
            }

            if (!updatedIssueStatus)
                jTransition = new JObject();
            return jTransition;
        }
        #endregion
    }
}
