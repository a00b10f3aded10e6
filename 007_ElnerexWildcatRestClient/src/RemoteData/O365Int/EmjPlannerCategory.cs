/*
 * Task categories Category1 through Category25, each with an EnumMember name such as category1 for
 * serialization. The values are implicit, so each member's number is one less than its suffix.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public enum EmjPlannerCategory
    {
        /// <summary>
        /// Category1 is value 0. For example, Category10 is 9 and Category25 is 24, so a stored
        /// number and the name's suffix differ by one.
        /// </summary>
        [EnumMember(Value = "category1")]
        Category1,
        [EnumMember(Value = "category2")]
        Category2,
        [EnumMember(Value = "category3")]
        Category3,
        [EnumMember(Value = "category4")]
        Category4,
        [EnumMember(Value = "category5")]
        Category5,
        [EnumMember(Value = "category6")]
        Category6,
        [EnumMember(Value = "category7")]
        Category7,
        [EnumMember(Value = "category8")]
        Category8,
        [EnumMember(Value = "category9")]
        Category9,
        [EnumMember(Value = "category10")]
        Category10,
        [EnumMember(Value = "category11")]
        Category11,
        [EnumMember(Value = "category12")]
        Category12,
        [EnumMember(Value = "category13")]
        Category13,
        [EnumMember(Value = "category14")]
        Category14,
        [EnumMember(Value = "category15")]
        Category15,
        [EnumMember(Value = "category16")]
        Category16,
        [EnumMember(Value = "category17")]
        Category17,
        [EnumMember(Value = "category18")]
        Category18,
        [EnumMember(Value = "category19")]
        Category19,
        [EnumMember(Value = "category20")]
        Category20,
        [EnumMember(Value = "category21")]
        Category21,
        [EnumMember(Value = "category22")]
        Category22,
        [EnumMember(Value = "category23")]
        Category23,
        [EnumMember(Value = "category24")]
        Category24,
        /// <summary>
        /// C# allows the trailing comma after the last member, and it adds no member.
        /// </summary>
        [EnumMember(Value = "category25")]
        Category25,
    }
}
