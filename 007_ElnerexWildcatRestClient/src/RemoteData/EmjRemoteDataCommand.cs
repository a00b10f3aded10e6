/*
 * Commands that add cloud or on-premises connections, with EnumMember string names for
 * serialization.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum EmjRemoteDataCommand
    {
        [EnumMember(Value = "addCloudConnection")]
        AddCloudConnection,
        [EnumMember(Value = "addOnPremisesConnection")]
        AddOnPremisesConnection
    }
}
