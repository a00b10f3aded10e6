/*
 * Query list styles, hierarchical or flat, fixed at the values 0 and 1.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum JiraQueryListStyle
    {
        [EnumMember(Value = "hierarchical")]
        Hierarchical = 0,
        [EnumMember(Value = "flat")]
        Flat = 1
    }
}
