/*
 * Query filter types with explicit values 0 to 3, so the stored numbers stay fixed even if members
 * are reordered.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum JiraQueryFilterType
    {
        [EnumMember(Value = "starred")]
        Starred = 0,
        [EnumMember(Value = "projectFilter")]
        ProjectFilter = 1,
        [EnumMember(Value = "ownedByOthers")]
        OwnedByOthers = 2,
        [EnumMember(Value = "ownedByMe")]
        OwnedByMe = 3
    }
}
