/*
 * Content types, text or HTML, with EnumMember string names for serialization.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjContentType
    {
        [EnumMember(Value = "text")]
        Text,
        [EnumMember(Value = "html")]
        Html
    }
}
