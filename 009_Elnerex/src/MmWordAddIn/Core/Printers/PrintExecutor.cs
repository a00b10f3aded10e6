using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.MmWordAddIn.Core.Commands;

namespace Elnerex.MmWordAddIn.Core.Printers
{
    /// <summary>
    /// One printed line: a topic's text (a title, bold) or a line of text, indented by its level.
    /// </summary>
    internal class PrintItem
    {
        internal PrintItem(string text, int level, bool isTitle)
        {
            Text = text;
            Level = level;
            IsTitle = isTitle;
        }

        internal string Text { get; }
        internal int Level { get; }
        internal bool IsTitle { get; }
    }

    /// <summary>
    /// Prints lines read from the map, page after page within the margins.
    /// </summary>
    internal abstract class PrintExecutor : IDisposable
    {
        private const float c_indent = 20f;

        protected PrintExecutor(WordAddIn addIn)
        {
            AddIn = addIn;
            Logger = addIn.Logger;
        }

        internal WordAddIn AddIn { get; }

        internal Elnerex.AddInLibrary.ILogger Logger { get; set; }

        /// <summary>
        /// The lines to print; read when printing starts.
        /// </summary>
        internal abstract IEnumerable<PrintItem> GetItems();

        internal PrintDocument CreateDocument(string documentName)
        {
            var document = new PrintDocument { DocumentName = documentName };
            document.BeginPrint += (sender, e) =>
            {
                m_items = null;
                m_nextItem = 0;
            };
            document.PrintPage += (sender, e) => e.HasMorePages = PrintPage(e.Graphics, e.MarginBounds);
            return document;
        }

        /// <summary>
        /// Draws the lines that fit from the next one on; true while lines are left for another page.
        /// </summary>
        internal bool PrintPage(Graphics graphics, Rectangle bounds)
        {
            m_items = m_items ?? GetItems().ToList();
            float top = bounds.Top;
            for (; m_nextItem < m_items.Count; ++m_nextItem)
            {
                PrintItem item = m_items[m_nextItem];
                Font font = item.IsTitle ? m_titleFont : m_textFont;
                float indent = item.Level * c_indent;
                SizeF size = graphics.MeasureString(item.Text, font, (int)(bounds.Width - indent));
                if (top + size.Height > bounds.Bottom && top > bounds.Top)
                    return true;
                graphics.DrawString(item.Text, font, Brushes.Black, new RectangleF(bounds.Left + indent, top, bounds.Width - indent, size.Height));
                top += size.Height;
            }
            return false;
        }

        public void Dispose()
        {
            m_titleFont.Dispose();
            m_textFont.Dispose();
        }

        private readonly Font m_titleFont = new Font(FontFamily.GenericSansSerif, 11f, FontStyle.Bold);
        private readonly Font m_textFont = new Font(FontFamily.GenericSansSerif, 10f);
        private List<PrintItem> m_items;
        private int m_nextItem;
    }

    /// <summary>
    /// Prints what a print command yields.
    /// </summary>
    internal class SimplePrintExecutor : PrintExecutor
    {
        internal SimplePrintExecutor(WordAddIn addIn, PrintCommand printCommand)
            : base(addIn)
        {
            m_printCommand = printCommand;
        }

        internal override IEnumerable<PrintItem> GetItems() => m_printCommand.Execute();

        private readonly PrintCommand m_printCommand;
    }

    /// <summary>
    /// Prints the map's topics as an outline: each topic's text indented by its depth.
    /// </summary>
    internal class OutlinePrintExecutor : PrintExecutor
    {
        internal OutlinePrintExecutor(WordAddIn addIn, IMapReader mapReader)
            : base(addIn)
        {
            m_mapReader = mapReader;
        }

        internal override IEnumerable<PrintItem> GetItems()
        {
            return new[] { m_mapReader.VisibleCentralTopic }.Concat(m_mapReader.FloatingTopics).SelectMany(topic => Outline(topic, 0)).ToList();
        }

        private static IEnumerable<PrintItem> Outline(ITopicReader topic, int level)
        {
            return new[] { new PrintItem(topic.Text, level, level == 0) }.Concat(topic.SubTopics.SelectMany(subTopic => Outline(subTopic, level + 1)));
        }

        private readonly IMapReader m_mapReader;
    }
}
