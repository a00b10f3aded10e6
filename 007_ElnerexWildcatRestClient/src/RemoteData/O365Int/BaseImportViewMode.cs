/*
 * Import view modes, import or query, with EnumMember string names.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum BaseImportViewMode
    {
        [EnumMember(Value = "import")]
        Import,
        [EnumMember(Value = "query")]
        Query
    }
}
