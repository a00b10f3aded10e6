/*
 * Defines the import modes and the query filter choices.
 */
using O365Comm.Columns;
using System.Runtime.Serialization;

namespace MMSharePointConnector.UI_Components.View_Models
{
    public enum ImportMode
    {
        NewQuery,
        EditTopicQuery
    }

    /// <summary>
    /// The EnumMember values fix the serialized names as "all", "msLists" and "documents". Renaming
    /// a C# member keeps stored data readable, but changing a Value does not.
    /// </summary>
    [DataContract]
    public enum QueryFilterType
    {
        [EnumMember(Value = "all")] All,
        [EnumMember(Value = "msLists")] MsLists,
        [EnumMember(Value = "documents")] Documents
    }
}
