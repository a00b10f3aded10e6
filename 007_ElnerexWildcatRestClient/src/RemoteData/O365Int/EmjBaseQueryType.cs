/*
 * Base query types, items or send-to, with EnumMember string names.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjBaseQueryType
    {
        [EnumMember(Value = "items")]
        Items,
        [EnumMember(Value = "sendTo")]
        SendTo
    }
}
