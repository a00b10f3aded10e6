using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Writes the first note of each topic, either as a linked sheet for HTML notes or as wrapped
    /// plain text.
    /// </summary>
    internal class NotesColumnView : DataColumnView
    {
        internal NotesColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) 
            : base(column, reader, writer, settings)
        {
        }
        
        internal override string BuildTitle()
        {
            return global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Notes;
        }
        
        internal override bool Render()
        {
            bool ok = true;
            
            int gridColumnIndex = m_column.ColumnIndex;
            bool withSheets = m_writer.SupportsSheets;
            foreach(KeyValuePair<int, List<ExportTopicsTree.Node>> rowToNodes in m_column.NodesByRows)
            {
                int gridRowIndex = rowToNodes.Key;
                
                // Only one topic, because column is grouped by type (note) and tag (empty for note column)
                ExportTopicsTree.Node node = rowToNodes.Value.FirstOrDefault(n => n.Data?.Notes?.Any() ?? false);
                if(node == null)
                    continue;  // End of data for this column

                // Only the first note is written; any others are ignored.
                var note = node.Data.Notes.First();  // Export ignores multiple notes
                // A separate sheet is used only for HTML notes and only when the writer supports
                // sheets.
                if(withSheets && note.IsHTML)
                {
                    // Create a note sheet for the note, link from the cell
                    string anchorName = node.Data.Text;		// Use topic name as the anchor/link name
                    
                    // A stored file path is used in place of the in-memory HTML when present.
                    // anchorName is passed by ref because the writer may change it, and the link
                    // below must use the returned name.
                    bool isOk = string.IsNullOrEmpty(note.FormattedTextPath)
                        ? m_writer.SetCellNoteSheet(note.FormattedText, ref anchorName, NoteContentFormat.HTML)
                        : m_writer.SetCellNoteFileSheet(note.FormattedTextPath, ref anchorName, NoteContentFormat.HTML);

                    // Creating sheet can sometimes fail (i.e. stream failure in MmDb library) if e.g. HTML source is wrong; fall back to plain text in that case
                    if(!isOk && !string.IsNullOrEmpty(note.PlainText))
                        isOk = m_writer.SetCellNoteSheet(note.PlainText, ref anchorName, NoteContentFormat.PlainText);
                    
                    // Non-critical error if both sheets failed to create; simply skip the column for the topic
                    if(isOk)
                    {
                        // Set cell value to topic's name value, and a link to the note sheet
                        string val = string.Format(global::Elnerex.MmExcel.Properties.Resources.NoteSheet_Format, node.Data.Text);
                        // The link goes to cell 0,0 of the note sheet named by anchorName.
                        ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, val) 
                            && m_writer.SetCellHyperlinkToCellValue(gridRowIndex, gridColumnIndex, 0, 0, anchorName);
                    }
                    else
                    {
                        // SF#4888, #4970 & #5059 - Fail gracefully (i.e. continue) when we can't create a note as a sheet - it isn't a critical error
                        string message = "Failed to create a note for topic's cell \"" + node.Data.Text + "\".";
                        // A failed note sheet is logged and ok stays true, so the export carries
                        // on.
                        Logger?.LogError(message + " Non critical error, execution continues.", null);
                    }
                }
                else
                {
                    // Single cell text
                    string text = note.PlainText;
                    // An empty plain-text note leaves the cell blank.
                    if (!string.IsNullOrEmpty(text))
                        ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, text) && m_writer.SetCellTextWrapped(gridRowIndex, gridColumnIndex, true);
                }

                if(!ok)
                    break;  // Negative result: fatal error of cell writing
            }
            
            return ok;
        }
    }
}
