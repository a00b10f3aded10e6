/*
 * Importance levels low, normal and high, implicitly 0, 1 and 2.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjTodoImportance
    {
        [EnumMember(Value = "low")]
        Low,
        [EnumMember(Value = "normal")]
        Normal,
        [EnumMember(Value = "high")]
        High
    }
}
