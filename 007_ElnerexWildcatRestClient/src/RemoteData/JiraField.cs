using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// One field of an issue. Value holds the field's plain value: the name (or option value) of
    /// an object field, with ValueFieldName telling which member it came from, the list of such
    /// values for an array field, or the scalar itself.
    /// </summary>
    internal class JiraField
    {
        private static readonly string[] c_valueFieldNames = new[] { "name", "value" };

        internal string Id { get; }

        internal string Name { get; }

        internal JToken Value { get; set; }

        internal string ValueFieldName { get; set; } = string.Empty;

        internal string IconUrl { get; set; } = string.Empty;

        /// <summary>
        /// The field as Jira renders it (renderedFields), or null.
        /// </summary>
        internal string Text { get; }

        internal IEnumerable<JiraFieldValue> AllowedValues { get; set; } = Enumerable.Empty<JiraFieldValue>();

        internal JiraField(string id, string name)
        {
            Id = id ?? string.Empty;
            Name = name ?? string.Empty;
        }

        internal JiraField(string id, string name, JToken value, string text) : this(id, name)
        {
            Text = text;
            switch (value)
            {
                case JObject jObject:
                    ValueFieldName = c_valueFieldNames.FirstOrDefault(n => jObject[n] is JValue) ?? string.Empty;
                    Value = string.IsNullOrEmpty(ValueFieldName) ? jObject : jObject[ValueFieldName];
                    IconUrl = jObject["iconUrl"]?.ToString() ?? string.Empty;
                    break;
                case JArray jArray:
                    Value = new JArray(jArray.Select(v => v is JObject o ? (c_valueFieldNames.Select(n => o[n]).FirstOrDefault(j => j is JValue) ?? o) : v));
                    break;
                default:
                    // A date field's "yyyy-MM-dd" is read as a date, so it compares equal to the
                    // date a topic sends back.
                    Value = value is null || value.Type == JTokenType.Null ? null
                        : value.Type == JTokenType.String && DateTime.TryParseExact((string)value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var date) ? new JValue(date)
                        : value;
                    break;
            }
        }

        /// <summary>
        /// The values as text: one per array item, one for a scalar, none for an empty field.
        /// </summary>
        internal List<string> GetTextValues()
        {
            switch (Value)
            {
                case null:
                    return new List<string>();
                case JArray jArray:
                    return jArray.Select(v => v.ToString()).ToList();
                default:
                    return Value.Type == JTokenType.Null ? new List<string>() : new List<string> { Value.ToString() };
            }
        }
    }
}
