using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// The edit metadata of one field of an issue (expand=editmeta): the field may be written,
    /// with these allowed values.
    /// </summary>
    [DataContract]
    internal class JiraFieldEditMetadata
    {
        [DataMember(Name = "key")]
        internal string Key { get; set; }

        [DataMember(Name = "fieldId")]
        internal string FieldId { get; set; }

        [DataMember(Name = "name")]
        internal string Name { get; set; } = string.Empty;

        [DataMember(Name = "required")]
        internal bool Required { get; set; }

        [DataMember(Name = "operations")]
        internal List<string> Operations { get; set; } = new List<string>();

        [DataMember(Name = "allowedValues")]
        internal List<JiraFieldValue> AllowedValues { get; set; } = new List<JiraFieldValue>();
    }

    internal static class JiraFieldEditMetadataExtensions
    {
        /// <summary>
        /// The metadata of the field, found by its key (Cloud and newer Data Center) or its
        /// fieldId (older Data Center), or null when the field may not be edited.
        /// </summary>
        internal static JiraFieldEditMetadata FirtsOrDefaultFieldEditMeta(this IEnumerable<JiraFieldEditMetadata> editFields, string fieldId, EmjRemoteConnectionType connectionType)
        {
            return editFields?.FirstOrDefault(m => m != null && (m.Key ?? m.FieldId) == fieldId);
        }

        internal static bool HasFieldEditMeta(this IEnumerable<JiraFieldEditMetadata> editFields, string fieldId, EmjRemoteConnectionType connectionType)
        {
            return editFields.FirtsOrDefaultFieldEditMeta(fieldId, connectionType) != null;
        }
    }
}
