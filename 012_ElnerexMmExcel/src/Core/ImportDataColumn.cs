/*
 * Maps each import column type to its localized title from the resource strings.
 */
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core
{
    internal static class ImportDataColumn
    {
        internal static string GetTypeTitle(ImportColumnType type)
        {
            // Starting from empty means a type with no case, or any value cast outside the enum,
            // falls through the switch and yields an empty title rather than an exception.
            var result = string.Empty;
            switch (type)
            {
                case ImportColumnType.Topic:
                    // Topic columns are titled as levels, matching ImportLayout, where a topic
                    // column is built as a Level.
                    result = Resources.ColumnTitle_Level;
                    break;
                case ImportColumnType.Property:
                    result = Resources.ColumnTitle_Property;
                    break;
                case ImportColumnType.Note:
                    result = Resources.ColumnTitle_Note;
                    break;
                case ImportColumnType.TaskStartDate:
                    result = Resources.ColumnTitle_StartDate;
                    break;
                case ImportColumnType.TaskDueDate:
                    result = Resources.ColumnTitle_DueDate;
                    break;
                case ImportColumnType.Link:
                    result = Resources.ColumnTitle_Hyperlink;
                    break;
                case ImportColumnType.Tag:
                    result = Resources.ColumnTitle_Tag;
                    break;
                case ImportColumnType.TaskResource:
                    result = Resources.ColumnTitle_Import_Resource;
                    break;
            }

            return result;
        }
    }
}
