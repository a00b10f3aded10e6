using System.Drawing;
using System.Linq;
using Elnerex.AddInLibrary;

namespace Elnerex.MmWordAddIn.Data
{
    /// <summary>
    /// What the export writes of the map; kept in the map by MapSettingsSerializer.
    /// </summary>
    internal class ExportSettings
    {
    }

    /// <summary>
    /// The printer and page chosen for printing the map; kept in the map by MapSettingsSerializer.
    /// </summary>
    internal class PrintSettings
    {
        public PrinterInfo PrinterSettings { get; set; } = new PrinterInfo();
        public PageInfo PageSetup { get; set; } = new PageInfo();

        internal class PrinterInfo
        {
            public string PrinterName { get; set; }
            public CopiesSettings CopiesInfo { get; set; } = new CopiesSettings();
        }

        internal class CopiesSettings
        {
            public bool Collate { get; set; }
            public short CopiesCount { get; set; } = 1;
        }

        internal class PageInfo
        {
            /// <summary>
            /// In hundredths of an inch; empty until a size is chosen.
            /// </summary>
            public Size PaperSize { get; set; }
        }
    }

    internal static class DataUtils
    {
        /// <summary>
        /// Whether the topic holds more than its text: a note, task data, links, properties, tags,
        /// comments or (withSubTopics) sub-topics.
        /// </summary>
        internal static bool HasExportInfo(ITopicReader topic, ExportSettings settings, bool withSubTopics)
        {
            return topic.Note != null || topic.Task != null || topic.Hyperlinks.Any() || topic.Properties.Any()
                || topic.Tags.Any() || topic.Comments.Any() || (withSubTopics && topic.SubTopics.Any());
        }
    }
}
