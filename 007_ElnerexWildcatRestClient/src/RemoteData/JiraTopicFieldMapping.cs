/*
 * Builds the host's topic JSON for one issue. TranslateIssue walks the query's mappings; for each
 * it picks the topic section, looks up the field description, collects values and allowed values,
 * and decides writability. AddIssueLink and AddIssueCount then add further entries to a topic that
 * is already built. Every entry goes through AddToSection, which creates a section array the first
 * time it is used, so a section appears only when something lands in it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Maps a Jira issue to topic JSON, the reverse of JiraIssueFieldMapping: each query mapping
    /// gives one field entry {id, name, type, readOnly, multipleValues, values, allowedValues} in
    /// the topic section of its topic field. A field is writable only where JiraIssueFieldMapping
    /// reads it back and the issue's edit metadata allows the edit; the status is changed through a
    /// transition, so it is writable wherever it is read back.
    /// </summary>
    internal static class JiraTopicFieldMapping
    {
        internal static JObject TranslateIssue(JiraIssue issue, IEnumerable<JiraQueryFieldMapping> fieldMappings, IEnumerable<JiraFieldDescription> fieldDescriptions, string baseUrl)
        {
            // The topic always carries the issue id, even when no mapping adds anything.
            var topic = new JObject { { RemoteDataConstants.Id, issue.Id } };
            // Null mappings produce a topic with only its id.
            foreach (var mapping in fieldMappings ?? Enumerable.Empty<JiraQueryFieldMapping>())
            {
                var section = GetSection(mapping.TopicField);
                // A field missing from the descriptions still yields an entry, named by its field
                // id and typed by the topic field alone.
                var description = fieldDescriptions?.FirstOrDefault(f => f.Id == mapping.FieldId);
                var values = GetValues(issue, mapping, description, baseUrl, out var allowedValues);
                // multipleValues is true when more than one value came out, or when the issue's
                // raw field is a JSON array even with one or no elements. For fields not in
                // issue.Fields, only the count decides.
                var jField = new JObject
                {
                    { RemoteDataConstants.Id, mapping.FieldId },
                    { RemoteDataConstants.Name, description?.Name ?? mapping.FieldId },
                    { RemoteDataConstants.Type, GetValueType(mapping.TopicField, description) },
                    { RemoteDataConstants.ReadOnly, !IsWritable(issue, mapping.FieldId, section, description) },
                    { RemoteDataConstants.MultipleValues, values.Count > 1 || (issue.Fields.TryGetValue(mapping.FieldId, out var f) && f.Value is JArray) },
                    { RemoteDataConstants.Values, values },
                    { RemoteDataConstants.AllowedValues, allowedValues },
                };
                AddToSection(topic, section, jField);
            }
            return topic;
        }

        /// <summary>
        /// Adds a linked issue as a hyperlink, a relationship to the linked issue's topic, or a
        /// property holding its link, as the query's link style says.
        /// </summary>
        internal static void AddIssueLink(JObject topic, JiraQueryLinkStyle linkStyle, JiraIssueLink link, string baseUrl)
        {
            // Value shared by every link style: the link title and the linked issue's browse URL.
            var linkValue = new JObject
            {
                { RemoteDataConstants.Text, link.Title },
                { RemoteDataConstants.Url, BuildIssueUrl(baseUrl, link.LinkedIssue.Key) },
            };
            string section;
            switch (linkStyle)
            {
                case JiraQueryLinkStyle.Hyperlink:
                    section = RemoteDataConstants.Hyperlinks;
                    break;
                case JiraQueryLinkStyle.Relationship:
                    section = RemoteDataConstants.Relationships;
                    // A relationship also carries the linked issue's id.
                    linkValue[RemoteDataConstants.Id] = link.LinkedIssue.Id;
                    break;
                case JiraQueryLinkStyle.PropertyUrl:
                    section = RemoteDataConstants.Properties;
                    break;
                // Any other link style adds nothing.
                default:
                    return;
            }
            // The entry id is the link id prefixed with issuelinks/. Link entries are always
            // read-only single values.
            AddToSection(topic, section, new JObject
            {
                { RemoteDataConstants.Id, "issuelinks/" + link.Id },
                { RemoteDataConstants.Name, link.Name },
                { RemoteDataConstants.Type, RemoteDataConstants.TypeStringId },
                { RemoteDataConstants.ReadOnly, true },
                { RemoteDataConstants.MultipleValues, false },
                { RemoteDataConstants.Values, new JArray(linkValue) },
            });
        }

        /// <summary>
        /// Adds the number of issues below a query or group topic as a read-only property.
        /// </summary>
        internal static void AddIssueCount(JObject topic, JiraQueryIssuesCount issuesCount, int count)
        {
            // Any other count style adds nothing here.
            if (issuesCount != JiraQueryIssuesCount.Property)
            {
                return;
            }
            AddToSection(topic, RemoteDataConstants.Properties, new JObject
            {
                { RemoteDataConstants.Id, RemoteDataConstants.CountPropertyId },
                { RemoteDataConstants.Name, Resources.JiraCountPropertyName },
                { RemoteDataConstants.Type, RemoteDataConstants.TypeIntegerId },
                { RemoteDataConstants.ReadOnly, true },
                { RemoteDataConstants.MultipleValues, false },
                { RemoteDataConstants.Values, new JArray(count) },
            });
        }

        /// <summary>
        /// Joins baseUrl, "browse" and the key as path parts; a null baseUrl counts as empty.
        /// </summary>
        private static string BuildIssueUrl(string baseUrl, string key) => UriPath.Combine(baseUrl ?? string.Empty, "browse", key);

        private static void AddToSection(JObject topic, string section, JObject jField)
        {
            // A missing section, or one that is not an array, is replaced by a new array before
            // adding.
            if (!(topic[section] is JArray jSection))
            {
                jSection = new JArray();
                topic[section] = jSection;
            }
            jSection.Add(jField);
        }

        /// <summary>
        /// Topic fields without an entry in the lookup table land in Properties.
        /// </summary>
        private static string GetSection(TopicField topicField) =>
            RemoteDataConstants.c_topicFieldToObjectFieldName.TryGetValue(topicField, out var section) ? section : RemoteDataConstants.Properties;

        private static string GetValueType(TopicField topicField, JiraFieldDescription description)
        {
            switch (topicField)
            {
                case TopicField.StartDate:
                case TopicField.DueDate:
                    // A start or due date keeps its time of day only when the Jira schema says
                    // datetime; with no description it is a plain date.
                    return description?.Schema?.Type == RemoteDataConstants.TypeDateTimeId ? RemoteDataConstants.TypeDateTimeId : RemoteDataConstants.TypeDateId;
                case TopicField.PropertyDate:
                    return RemoteDataConstants.TypeDateId;
                case TopicField.PropertyDateTime:
                    return RemoteDataConstants.TypeDateTimeId;
                case TopicField.PropertyNumber:
                    return RemoteDataConstants.TypeNumberId;
                case TopicField.Priority:
                case TopicField.PropertyInteger:
                    // Priority is reported as an integer, like PropertyInteger.
                    return RemoteDataConstants.TypeIntegerId;
                case TopicField.Progress:
                case TopicField.PropertyPercentage:
                    return RemoteDataConstants.TypePercentageId;
                case TopicField.PropertyBoolean:
                    return RemoteDataConstants.TypeBooleanId;
                case TopicField.PropertyMultilineText:
                    return RemoteDataConstants.TypeMultiLineTextId;
                default:
                    // Every other topic field, text and links included, is typed as string.
                    return RemoteDataConstants.TypeStringId;
            }
        }

        /// <summary>
        /// True where JiraIssueFieldMapping.TranslateTopic reads the field back from this section
        /// and the issue lets it be changed.
        /// </summary>
        private static bool IsWritable(JiraIssue issue, string fieldId, string section, JiraFieldDescription description)
        {
            switch (fieldId)
            {
                // Status ignores the edit metadata because it changes by transition, and it is
                // writable as a tag, icon or property. For example, status mapped to Notes is
                // read-only.
                case "status":
                    return section == RemoteDataConstants.Tags || section == RemoteDataConstants.Icons || section == RemoteDataConstants.Properties;
                case "assignee":
                    // Assignee is writable only into resources and priority only into the priority
                    // or a property, and both only when the edit metadata lists them.
                    return issue.EditMetadata.ContainsKey(fieldId) && section == RemoteDataConstants.Resources;
                case "priority":
                    return issue.EditMetadata.ContainsKey(fieldId) && (section == RemoteDataConstants.Priority || section == RemoteDataConstants.Properties);
                default:
                    // Any other field is writable only if its schema is a date or datetime, the
                    // issue allows editing it, and it goes to start date, due date or a property.
                    // For example, a custom date field mapped to DueDate with edit metadata is
                    // writable, the same field mapped to Notes is not, and summary never is.
                    var isDate = description?.Schema?.Type == RemoteDataConstants.TypeDateId || description?.Schema?.Type == RemoteDataConstants.TypeDateTimeId;
                    return isDate && issue.EditMetadata.ContainsKey(fieldId) &&
                        (section == RemoteDataConstants.StartDate || section == RemoteDataConstants.DueDate || section == RemoteDataConstants.Properties);
            }
        }

        private static JArray GetValues(JiraIssue issue, JiraQueryFieldMapping mapping, JiraFieldDescription description, string baseUrl, out JArray allowedValues)
        {
            // Both arrays start empty, so an issue lacking the field yields an entry with no
            // values and no allowed values.
            allowedValues = new JArray();
            var values = new JArray();
            var topicField = mapping.TopicField;
            switch (mapping.FieldId)
            {
                case "summary":
                    // Summary and description always give exactly one value, an empty string when
                    // null.
                    values.Add(issue.Summary ?? string.Empty);
                    break;
                case "description":
                    values.Add(issue.Description ?? string.Empty);
                    break;
                case "comment":
                    // The comment topic fields get author, text and creation time for each
                    // comment; any other topic field gets just the bodies.
                    if (topicField == TopicField.Comments || topicField == TopicField.Comment)
                    {
                        values.AddRange(issue.Comments.Select(c => new JObject
                        {
                            { RemoteDataConstants.Author, c.Author },
                            { RemoteDataConstants.Text, c.Body },
                            { RemoteDataConstants.Created, c.Created },
                        }));
                    }
                    else
                    {
                        values.AddRange(issue.Comments.Select(c => c.Body));
                    }
                    break;
                case "issuekey":
                    // Mapped to a hyperlink, the key becomes the text plus the browse URL;
                    // otherwise it is the plain key.
                    if (topicField == TopicField.Hyperlink)
                    {
                        values.Add(new JObject { { RemoteDataConstants.Text, issue.Key }, { RemoteDataConstants.Url, BuildIssueUrl(baseUrl, issue.Key) } });
                    }
                    else
                    {
                        values.Add(issue.Key);
                    }
                    break;
                case "priority":
                    // A negative priority adds no value.
                    if (issue.Priority >= 0)
                    {
                        values.Add(issue.Priority);
                    }
                    if (issue.EditMetadata.TryGetValue("priority", out var priorityMeta))
                    {
                        // The allowed priorities are the edit metadata's allowed ids, each passed
                        // through DeserializePriority. Ids that it cannot turn into a value are
                        // dropped.
                        allowedValues.AddRange(priorityMeta.AllowedValues.Select(v => JiraDataUtilities.DeserializePriority(new JObject { { "id", v.Id } })).Where(p => p.HasValue).Select(p => p.Value));
                    }
                    break;
                case "assignee":
                    // An assignee with neither id nor name adds no value.
                    if (!string.IsNullOrEmpty(issue.Assignee.Id) || !string.IsNullOrEmpty(issue.Assignee.Name))
                    {
                        if (topicField == TopicField.Resource || topicField == TopicField.Resources)
                        {
                            values.Add(new JObject
                            {
                                { RemoteDataConstants.Id, issue.Assignee.Id },
                                { RemoteDataConstants.Name, issue.Assignee.Name },
                                { RemoteDataConstants.Email, issue.Assignee.Email },
                            });
                        }
                        else
                        {
                            // As text, the assignee shows its display name, or its name when the
                            // display name is empty.
                            values.Add(string.IsNullOrEmpty(issue.Assignee.DisplayName) ? issue.Assignee.Name : issue.Assignee.DisplayName);
                        }
                    }
                    break;
                default:
                    // Any other field comes from the issue's raw fields, and its allowed values
                    // are the distinct non-empty names.
                    if (issue.Fields.TryGetValue(mapping.FieldId, out var field))
                    {
                        values = GetFieldValues(field, topicField);
                        allowedValues.AddRange(field.AllowedValues.Select(v => v.Name).Where(n => !string.IsNullOrEmpty(n)).Distinct());
                    }
                    break;
            }
            return values;
        }

        private static JArray GetFieldValues(JiraField field, TopicField topicField)
        {
            var values = new JArray();
            // Every case starts from the field's text values.
            var texts = field.GetTextValues();
            switch (topicField)
            {
                case TopicField.Icon:
                case TopicField.Icons:
                    // Every icon shares the field's single IconUrl.
                    values.AddRange(texts.Select(t => new JObject { { RemoteDataConstants.Text, t }, { RemoteDataConstants.Url, field.IconUrl } }));
                    break;
                case TopicField.Hyperlink:
                case TopicField.Hyperlinks:
                    // Each text is used as both the link text and the URL.
                    values.AddRange(texts.Select(t => new JObject { { RemoteDataConstants.Text, t }, { RemoteDataConstants.Url, t } }));
                    break;
                case TopicField.Notes:
                    // Notes get one value: the field's Text, or, when that is null, the texts
                    // joined by newlines.
                    values.Add(field.Text ?? string.Join("\n", texts));
                    break;
                case TopicField.StartDate:
                case TopicField.DueDate:
                case TopicField.PropertyDate:
                case TopicField.PropertyDateTime:
                    // Dates are read from the raw value, element by element when it is an array.
                    foreach (var token in field.Value is JArray jArray ? jArray.ToList() : new List<JToken> { field.Value })
                    {
                        // A token is kept when it already is a JSON date or its text parses as a
                        // DateTime in the current culture. Text that does not parse, and any
                        // object, is dropped.
                        if (token is JValue jValue && (jValue.Type == JTokenType.Date || DateTime.TryParse(jValue.ToString(), out _)))
                        {
                            values.Add(jValue.Type == JTokenType.Date ? jValue : new JValue(DateTime.Parse(jValue.ToString())));
                        }
                    }
                    break;
                case TopicField.Priority:
                case TopicField.PropertyNumber:
                case TopicField.PropertyInteger:
                case TopicField.PropertyPercentage:
                    // Only texts that parse as double are kept, as numbers, using the current
                    // culture. For example, "3" and "2.5" give 3 and 2.5, while "High" is dropped.
                    values.AddRange(texts.Where(t => double.TryParse(t, out _)).Select(t => double.Parse(t)));
                    break;
                case TopicField.Resource:
                case TopicField.Resources:
                    // Resources carry only a name.
                    values.AddRange(texts.Select(t => new JObject { { RemoteDataConstants.Name, t } }));
                    break;
                case TopicField.Text:
                case TopicField.TopicText:
                    // Text fields get one value with the texts joined by ", ". For example, "a"
                    // and "b" give "a, b".
                    values.Add(string.Join(", ", texts));
                    break;
                default:
                    // Other topic fields get one value per text.
                    values.AddRange(texts);
                    break;
            }
            return values;
        }
    }
}
