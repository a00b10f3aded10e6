/*
 * Container types. Group is the only member, so its value is 0.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjContainerType
    {
        [EnumMember(Value = "group")]
        Group
    }
}
