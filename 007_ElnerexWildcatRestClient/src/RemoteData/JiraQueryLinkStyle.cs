/*
 * Query link styles. The values are implicit: None is 0, Hyperlink 1, Relationship 2 and
 * PropertyUrl 3.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum JiraQueryLinkStyle
    {
        [EnumMember(Value = "")]
        None,
        [EnumMember(Value = "hyperlink")]
        Hyperlink,
        [EnumMember(Value = "relationship")]
        Relationship,
        [EnumMember(Value = "propertyUrl")]
        PropertyUrl
    }
}
