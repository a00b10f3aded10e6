using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Writes icons of the group Id as comma-joined names, and also as images side by side when
    /// graphic output is chosen and the writer supports images.
    /// </summary>
    internal class IconColumnView : DataColumnView
    {
        internal IconColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) 
            : base(column, reader, writer, settings)
        {
        }
        
        internal override string BuildTitle()
        {
            // No need to find tag: title is the same if no icon in the column contains one
            string title = string.Empty;
            // The title comes from the first row's first node only; if that node has no icon of
            // this group, the title is empty.
            TopicData.Icon icon = m_column.NodesByRows.FirstOrDefault().Value?.FirstOrDefault()?.Data?.Icons?.FirstOrDefault(
                i => i.GroupId == m_column.Id);
            if(icon != null)
            {
                using(IGroupReader group = m_reader.GetIconsGroup(icon.GroupId))
                {
                    // Uses the group name when the group reader or its group is null, falling back
                    // to the icon name.
                    string tag = group?.Group.Name ?? icon.Name;
                    title = GetIconsTitle(tag);
                }
            }
            return title;
        }
        
        internal override bool Render()
        {
            bool ok = true;
            
            int gridColumnIndex = m_column.ColumnIndex;
            // Images need both the Graphic setting and writer support; otherwise only text is
            // written.
            bool writeImage = m_settings.IconsGroups?.RepresentationType == ExportType.Graphic && m_writer.SupportsImages;
            foreach(KeyValuePair<int, List<ExportTopicsTree.Node>> rowToNodes in m_column.NodesByRows)
            {
                int gridRowIndex = rowToNodes.Key;
                
                // Only one topic, because column is grouped by icon group and text (tag) pair, and icon column values used for Tag sorting, SF#4776
                ExportTopicsTree.Node node = rowToNodes.Value.FirstOrDefault(n => n.Data?.Icons?.Any(i => i.GroupId == m_column.Id) ?? false);
                if(node == null)
                    continue;  // End of data for this column
                
                IEnumerable<TopicData.Icon> icons = node.Data.Icons.Where(i => i.GroupId == m_column.Id);
                if(!icons.Any())
                    continue;  // No icons in the column (shouldn't happen, but just in case)

                string text = JoinIconNames(icons);
                // Text is written first so the cell keeps the names even when an image stream is
                // missing.
                ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, text);
                if(ok && writeImage)
                {
                    // Show each icon as image; they're written continuously one by one horizontally
                    PointF topLeft = default(PointF);
                    foreach(TopicData.Icon icon in icons)
                    {
                        using(Stream imageStream = m_reader.GetTopicIconImage(node.Data.Id, icon.Signature))
                        {
                            // Icons can be missing from file (e.g. on error), but there is still supposed to be a text value in the cell
                            if(imageStream != null)
                            {
                                ok = m_writer.SetCellImageValue(gridRowIndex, gridColumnIndex, imageStream, GraphicsUtils.m_iconSize_mm, topLeft);
                                if(ok)
                                {
                                    // Stretch rectangle to the right; other images should be written next to the previous one
                                    topLeft.X += GraphicsUtils.m_iconSize_mm.Width;
                                }
                                else
                                    break;  // Negative result: fatal error of cell writing
                            }
                        }
                    }
                }	// if(writeImage)
                
                if(!ok)
                    break;  // Negative result: fatal error of cell writing
            }
            
            return ok;
        }

        internal static string GetIconsTitle(string tag)
        {
            return string.Format(global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Icons_Format, tag);
        }

        /// <summary>
        /// For example, icons named "A" and "B" give "A, B".
        /// </summary>
        internal static string JoinIconNames(IEnumerable<TopicData.Icon> icons)
        {
            return string.Join(", ", icons.Select(i => i.Name));
        }
    }
}
