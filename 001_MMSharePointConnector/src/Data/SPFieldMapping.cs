/*
 * Maps one SharePoint field, identified by display and internal name, to a topic field, with
 * data-contract names for serialization. FieldId is the internal name, or empty when that is null,
 * and a mapping is valid only when FieldId is non-empty. Two mappings are equal when their display
 * name, internal name and topic field all match.
 */
using System;
using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Newtonsoft.Json;

namespace MMSharePointConnector.Data
{
    [DataContract]
    public class SPFieldMapping : IRemoteDataMapping, IEquatable<SPFieldMapping>
    {
        [DataMember(Name = "name")]
        public string DisplayName { get; set; }
        [DataMember(Name = "internalName")]
        public string InternalName { get; set; }

        // Remote Data-required properties

        [IgnoreDataMember]
        public bool IsValid => !string.IsNullOrEmpty(FieldId);

        [IgnoreDataMember]
        public string FieldId => InternalName ?? string.Empty;
        [DataMember(Name = "topicField")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<TopicField>))]
        public TopicField TopicField { get; set; } = TopicField.Unknown;

        /// <summary>
        /// TopicField is left out of the hash but FieldId is included; FieldId comes from
        /// InternalName, so mappings that are equal still hash alike.
        /// </summary>
        public override int GetHashCode() => HashCode.Combine(DisplayName, InternalName, FieldId);

        public override bool Equals(object obj) => Equals(obj as SPFieldMapping);

        public bool Equals(SPFieldMapping other)
        {
            // No == operator is defined on this class, so this is a reference check; a null other
            // leaves it false and skips the field comparison.
            bool result = this == other;
            if (!result && other is not null)
            {
                result = DisplayName == other.DisplayName &&
                         InternalName == other.InternalName &&
                         TopicField == other.TopicField;
            }

            return result;
        }

        /// <summary>
        /// Copies the three settable properties; FieldId and IsValid are derived from them.
        /// </summary>
        public SPFieldMapping Clone() => new SPFieldMapping
        {
            DisplayName = DisplayName,
            InternalName = InternalName,
            TopicField = TopicField
        };
    }
}
