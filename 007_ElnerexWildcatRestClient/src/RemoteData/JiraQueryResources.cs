/*
 * Query resource options with explicit values 0 to 3 and EnumMember string names for
 * serialization.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum JiraQueryResources
    {
        [EnumMember(Value = "")]
        None = 0,
        [EnumMember(Value = "issuesOnly")]
        IssuesOnly = 1,
        [EnumMember(Value = "group")]
        Group = 2,
        [EnumMember(Value = "all")]
        All = 3
    }
}
