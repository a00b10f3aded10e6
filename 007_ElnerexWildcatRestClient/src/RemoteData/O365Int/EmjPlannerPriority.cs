/*
 * Priorities urgent, important, medium and low, numbered 0 to 3 implicitly in that order.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjPlannerPriority
    {
        [EnumMember(Value = "urgent")]
        Urgent,
        [EnumMember(Value = "important")]
        Important,
        [EnumMember(Value = "medium")]
        Medium,
        [EnumMember(Value = "low")]
        Low
    }
}
