/*
 * Holds one export entry: a fixed type, a title, an id turned into an empty string when null or
 * empty, and a sort index that stays at int.MaxValue until it is assigned.
 */
namespace Elnerex.MmWordAddIn.Data
{
    internal class ExportDataItem
    {
        //--- Construction
        internal ExportDataItem(ExportDataItemType type, string title, string id = null)
        {
            Type = type;
            Title = title;
            Id = string.IsNullOrEmpty(id) ? string.Empty : id;
        }


        //--- Properties
        internal string Id { get; set; } = string.Empty;
        internal string Title { get; set; } = string.Empty;
        internal int SortIndex { get; set; } = int.MaxValue;
        internal ExportDataItemType Type { get; }
    }
}
