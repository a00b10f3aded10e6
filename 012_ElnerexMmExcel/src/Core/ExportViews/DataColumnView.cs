/*
 * Serves as the base for one exported column. It holds the source column, the map reader, the grid
 * writer and the export settings passed to the constructor, and exposes the column's title and
 * position. Subclasses supply the title text and write the cells, while the shared RenderHeader
 * writes the header cell from the header settings. Title starts empty and is written as the header
 * text, so an unassigned Title gives an empty header.
 */
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using System;
using System.Drawing;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Represents a column with data from some mind map
    /// </summary>
    internal abstract class DataColumnView
    {
        /// <summary>
        /// Set once by the constructor and shared with subclasses, which read rows, ids and indexes
        /// from it.
        /// </summary>
        protected readonly ExportDataColumn m_column;
        protected readonly IGridWriter m_writer;
        protected readonly IMapReader m_reader;
        protected readonly ExportSettings m_settings;

        /// <summary>
        /// Render current column (in a prepared output)
        /// </summary>
        internal abstract bool Render();

        /// <summary>
        /// Creates title of the column
        /// May differ from standard title in cases when some special
        /// title must be created (e.g. ReferredByPeitly properties)
        /// </summary>
        internal abstract string BuildTitle();

        #region Properties

        internal string Title { get; set; } = string.Empty;

        internal DataColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
        {
            m_column = column;
            m_writer = writer;
            m_reader = reader;
            m_settings = settings;
        }

        internal ILogger Logger { get; set; }

        internal ExportDataColumn Column { get { return m_column; } }

        /// <summary>
        /// Shortcut to the source column's index, used as the position for every header call.
        /// </summary>
        internal int ColumnIndex { get { return m_column.ColumnIndex; } }

        /// <summary>
        /// Specifies whether this column is empty. A column is
        /// considered empty if it doesn't have any non-empty rows.
        /// Not all descendants actually support this functionality.
        /// </summary>
        internal virtual bool ContentEmpty { get { return false; } }

        #endregion

        #region Implementation

        /// <returns>true if success or false if any error</returns>
        internal bool RenderHeader()
        {
            bool isSuccess = true;
            // When Header is null or Build is false, the header is left untouched and true is
            // returned.
            if (m_settings.Header?.Build == true)
            {
                isSuccess = m_writer.SetHeaderTitle(this.ColumnIndex, this.Title);
                // Each step runs only if the previous one succeeded, so the first failing writer
                // call ends header rendering with false.
                if (isSuccess && m_writer.SupportsColors)
                {
                    if (isSuccess && m_settings.Header.FillColor != null)
                    {
                        // A Transparent setting means the default colour derived from the map
                        // through the reader is used. A null setting skips the call and leaves the
                        // writer's own default.
                        var colorFill = m_settings.Header.FillColor.Value == Color.Transparent ? DataUtils.GetHeaderDefaultFillColor(m_reader) : m_settings.Header.FillColor.Value;
                        isSuccess = m_writer.SetHeaderBackgroundColor(this.ColumnIndex, colorFill);
                    }
                    if (isSuccess && m_settings.Header.LineColor != null)
                    {
                        var colorLine = m_settings.Header.LineColor.Value == Color.Transparent ? DataUtils.GetHeaderDefaultLineColor(m_reader) : m_settings.Header.LineColor.Value;
                        isSuccess = m_writer.SetHeaderBorderColor(this.ColumnIndex, colorLine);
                    }
                    if (isSuccess && m_settings.Header.TextColor != null)
                    {
                        var colorText = m_settings.Header.TextColor.Value == Color.Transparent ? DataUtils.GetHeaderDefaultTextColor(m_reader) : m_settings.Header.TextColor.Value;
                        isSuccess = m_writer.SetHeaderTextColor(this.ColumnIndex, colorText);
                    }
                }
                if (isSuccess && m_writer.SupportsFonts)
                {
                    // The font is set when either a name or a size is given; the missing one is
                    // passed on as it is.
                    if (isSuccess && (!String.IsNullOrEmpty(m_settings.Header.FontName) || m_settings.Header.FontSize != null))
                    {
                        isSuccess = m_writer.SetHeaderFont(this.ColumnIndex, m_settings.Header.FontName, m_settings.Header.FontSize);
                    }
                    if (isSuccess && m_settings.Header.FontStyleAttributes != null)
                    {
                        // Each style flag is tested separately against the FontStyle bitmask, so
                        // Bold | Italic sends true, true, false, false.
                        isSuccess = m_writer.SetHeaderFontStyle(this.ColumnIndex,
                            (m_settings.Header.FontStyleAttributes & FontStyle.Bold) != 0,
                            (m_settings.Header.FontStyleAttributes & FontStyle.Italic) != 0,
                            (m_settings.Header.FontStyleAttributes & FontStyle.Strikeout) != 0,
                            (m_settings.Header.FontStyleAttributes & FontStyle.Underline) != 0);
                    }
                }
            }
            return isSuccess;
        }

        #endregion
    }
}
