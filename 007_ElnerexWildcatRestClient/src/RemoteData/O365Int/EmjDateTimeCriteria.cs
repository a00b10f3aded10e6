/*
 * Date range choices: a custom range plus named relative periods, such as today, this, next or
 * last week, the next or last two weeks, this or last month, and this, next or last year.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjDateTimeCriteria
    {
        /// <summary>
        /// Custom comes first, so its value is 0 and it is what default(EmjDateTimeCriteria)
        /// returns.
        /// </summary>
        [EnumMember(Value = "custom")]
        Custom,
        [EnumMember(Value = "today")]
        Today,
        [EnumMember(Value = "thisWeek")]
        ThisWeek,
        [EnumMember(Value = "nextWeek")]
        NextWeek,
        [EnumMember(Value = "next2Weeks")]
        Next2Weeks,
        [EnumMember(Value = "lastWeek")]
        LastWeek,
        [EnumMember(Value = "last2Weeks")]
        Last2Weeks,
        [EnumMember(Value = "thisMonth")]
        ThisMonth,
        [EnumMember(Value = "lastMonth")]
        LastMonth,
        [EnumMember(Value = "thisYear")]
        ThisYear,
        [EnumMember(Value = "nextYear")]
        NextYear,
        [EnumMember(Value = "lastYear")]
        LastYear
    }
}
