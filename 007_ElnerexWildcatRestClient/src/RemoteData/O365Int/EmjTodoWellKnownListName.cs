/*
 * Well-known list names. None is value 0 and serializes as none, so it is the default.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjTodoWellKnownListName
    {
        [EnumMember(Value = "none")]
        None,
        [EnumMember(Value = "defaultList")]
        DefaultList,
        [EnumMember(Value = "flaggedEmails")]
        FlaggedEmails
    }
}
