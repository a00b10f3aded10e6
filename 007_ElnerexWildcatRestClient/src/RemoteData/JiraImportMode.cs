/*
 * Import modes. The enum names StringEnumConverterWithDefault as its JsonConverter, and each
 * member has an EnumMember string name.
 */
using Elnerex.IO.Utilities;
using Newtonsoft.Json;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    [JsonConverter(typeof(StringEnumConverterWithDefault<JiraImportMode>))]
    public enum JiraImportMode
    {
        [EnumMember(Value = "connection")]
        Connection,
        [EnumMember(Value = "query")]
        Query
    }
}
