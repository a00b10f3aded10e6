/*
 * Remote connection kinds. Each carries an EnumMember string name that EnumMember-aware
 * serializers write and read.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public enum EmjRemoteConnectionType
    {
        [EnumMember(Value = "cloud")]
        Cloud,
        [EnumMember(Value = "onPremises")]
        OnPremises,
        [EnumMember(Value = "sendTo")]
        SendTo,
        [EnumMember(Value = "onRoad")]
        OnRoad
    }
}
