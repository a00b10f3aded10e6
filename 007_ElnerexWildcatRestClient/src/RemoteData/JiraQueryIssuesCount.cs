/*
 * Issue count options, None or Property, with EnumMember string names.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum JiraQueryIssuesCount
    {
        [EnumMember(Value = "")]
        None,
        [EnumMember(Value = "property")]
        Property
    }
}
