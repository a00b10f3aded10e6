/*
 * Credential types, personal or business. Personal is value 0, so it is the default.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjCredentialType
    {
        [EnumMember(Value = "personal")]
        Personal,
        [EnumMember(Value = "business")]
        Business
    }
}
