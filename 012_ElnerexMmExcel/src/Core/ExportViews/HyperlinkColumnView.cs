using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.AddInLibrary.Extensions;
using Elnerex.IO.Grid;
using Elnerex.IO.Utilities;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Writes hyperlink number Id of each topic as text, an external link, or a link to a cell or
    /// map topic.
    /// </summary>
    internal class HyperlinkColumnView : DataColumnView
    {
        internal HyperlinkColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) 
            : base(column, reader, writer, settings)
        {
        }
        
        internal override string BuildTitle()
        {
            bool isSingle = !m_column.Parent.Where(c => c.Type == ExportColumnType.Hyperlink).Skip(1).Any();
            if(isSingle)
                return global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Hyperlink;
            
            return string.Format(global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Hyperlink_Format, Convert.ToInt32(m_column.Id) + 1);
        }
        
        internal override bool Render()
        {
            bool ok = true;
            
            int gridColumnIndex = m_column.ColumnIndex;
            int hyperlinkIndex = Convert.ToInt32(m_column.Id);
            foreach(KeyValuePair<int, List<ExportTopicsTree.Node>> rowToNodes in m_column.NodesByRows)
            {
                int gridRowIndex = rowToNodes.Key;
                
                // Only one topic, because column is grouped by type (hyperlink) and tag (empty for hyperlink column)
                ExportTopicsTree.Node node = rowToNodes.Value.FirstOrDefault(n => n.Data?.Hyperlinks?.Any() ?? false);
                if(node == null)
                    continue;  // End of data for this column

                TopicData.Hyperlink hyperlink = node.Data.Hyperlinks.ElementAtOrDefault(hyperlinkIndex);
                if(hyperlink == null)
                    continue;  // No hyperlink at the index

                // An unnamed link shows its URL as the cell text.
                string linkName = string.IsNullOrEmpty(hyperlink.Name) ? hyperlink.Url : hyperlink.Name;
                string linkAddress = hyperlink.Address;
                string linkUrl = hyperlink.Url;
                string linkTargetTopicId = hyperlink.TargetTopicId;
                
                if(string.IsNullOrEmpty(linkTargetTopicId))
                {
                    // A link to an external resource: file, web-page, whatever
                    
                    if(m_writer.SupportsLinks)
                    {
                        // Cell refers a link: use name as text and address as hyperlink
                        ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkName) 
                            && m_writer.SetCellHyperlinkValue(gridRowIndex, gridColumnIndex, linkUrl);
                    }
                    else
                    {
                        // Cell doesn't support links: set whole link to text, let user handle it
                        ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkUrl);
                    }
                }
                else
                {
                    // A link to a map topic: map (or nothing, if none selected) as address and topic ID as sub-address
                    
                    if(m_writer.SupportsLinks)
                    {
                        // #4975 - If target topic is in the export columns (e.g. a relationship), we can create an internal hyperlink
                        ExportDataColumn targetColumn;
                        int targetGridRowIndex, targetGridColumnIndex;
                        // A target topic that was exported gets a link to its cell instead of an
                        // mj-map address.
                        if(m_column.Parent.FindTopicColumn(linkTargetTopicId, out targetColumn, out targetGridRowIndex, out targetGridColumnIndex))
                        {
                            ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkName) 
                                && m_writer.SetCellHyperlinkToCellValue(gridRowIndex, gridColumnIndex, targetGridRowIndex, 
                                    targetGridColumnIndex, null);
                        }
                        // The rest is reference to external resouce (as above)
                        else if(string.IsNullOrEmpty(linkAddress))
                        {
                            // Self-linking (to the exported map): use name as text and no link, because self-link is pointless
                            ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkName);
                        }
                        else 
                        {
                            // A link to an external map topic: use name as text and map + topic as hyperlink
                            linkUrl = BuildMjMapLink(linkAddress, linkTargetTopicId);
                            ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkName) 
                                && m_writer.SetCellHyperlinkValue(gridRowIndex, gridColumnIndex, linkUrl);
                        }
                    }
                    else
                    {
                        // Cell doesn't support links: set whole link to text, let user handle it
                        linkUrl = BuildMjMapLink(linkAddress, linkTargetTopicId);
                        ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, linkUrl);
                    }
                }

                if(!ok)
                    break;  // Negative result: fatal error of cell writing
            }
            
            return ok;
        }
        
        /// <summary>
        /// Builds an mj-map address for a topic; an empty address means the exported map itself.
        /// </summary>
        private string BuildMjMapLink(string address, string topicId)
        {
            if(string.IsNullOrEmpty(address))
            {
                // i.e. try to link to the exported map
                address = m_reader.FullName;
            }
            else
            {
                // Address can be relative to the map that contained the link
                // SF#4974 - It may also be a UNC path from an old map (using '\' instead of '/'); this was only a problem when converting this file to a URI
                try
                {
                    // Use RaiiGuard to restore current directory after resolving against the hyperlink base
                    string hyperLinkBase = m_reader.CurrentHyperlinkBase;
                    // GetFullPath resolves against the process current directory, so it is
                    // switched to the hyperlink base folder for this call and then restored.
                    string oldCurrentDirectory = Environment.CurrentDirectory;
                    
                    using (new RAIIGuard(
                        () => { Environment.CurrentDirectory = Path.GetDirectoryName(hyperLinkBase); }, 
                        () => { Environment.CurrentDirectory = oldCurrentDirectory; }))
                    {
                        // If resolving fails, the address is kept as given.
                        address = Path.GetFullPath(address);
                    }
                }
                catch(Exception)
                {
                    // Silent: SF#4974 - Error converting a path to a URI; continue anyway
                }
            }
            
            if(!string.IsNullOrEmpty(topicId))
            {
                try
                {
                    // The topic id is read as Base64 bytes of a Guid and written in braces form,
                    // e.g. "{xxxxxxxx-xxxx-...}"; if this fails, the raw id is kept.
                    byte[] idBytes = Convert.FromBase64String(topicId);
                    Guid idGuid = new Guid(idBytes);
                    topicId = idGuid.ToString("B");
                }
                catch(Exception)
                {
                    // silent if failed; we have other problems...
                }
            }
            
            // The "#oid=" part is added only when a topic id is present.
            return string.IsNullOrEmpty(topicId) ? ("mj-map://" + address) : ("mj-map://" + address + "#oid=" + topicId);
        }
        
    }
}
