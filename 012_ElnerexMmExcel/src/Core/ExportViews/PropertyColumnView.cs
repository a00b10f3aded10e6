/*
 * Turns one group of mind map topic properties into one grid column, with a typed cell write for
 * each row. BuildTitle finds this column's property on the first node of the first row and pairs
 * its name with a localized format name through GetPropertyTitle and GetPropertyFormatTitle.
 * Render walks the rows in NodesByRows and finds the property whose group id equals the column Id.
 * It then picks a writer call by the property's format, so numbers, dates, percentages and
 * currency keep their real types instead of becoming text. If a value cannot be converted it is
 * written as display text, and the first failed write stops the whole column.
 */
using System;
using System.Drawing;
using System.Linq;

using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Provides various functionality related to the export of a mind map property columns
    /// </summary>
    internal class PropertyColumnView : DataColumnView
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <c>PropertyColumnView</c> class.
        /// </summary>
        /// <param name="column">The column used for data export.</param>
        /// <param name="reader">An object used to read data from a mind map.</param>
        /// <param name="writer">An object used to export data to a table view.</param>
        /// <param name="settings">The data export settings.</param>
        internal PropertyColumnView(ExportDataColumn column, Elnerex.AddInLibrary.IMapReader reader,
                                    IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings) { }

        #endregion

        #region Implementation of the DataColumnView abstract class

        /// <summary>
        /// Builds a title for the column.
        /// </summary>
        internal override string BuildTitle()
        {
            // Stays empty when the first node has no property of this column's group, so the
            // header cell gets an empty string.
            var title = string.Empty;

            // Only the first node of the first row is checked, so the title depends on that one
            // node and other rows are never read.
            var node = m_column.NodesByRows
                .FirstOrDefault().Value?.FirstOrDefault();

            // A property belongs to this column when DataUtils.GetPropertyGroupId returns the
            // column Id; a null Properties collection leaves property null and the title empty.
            var property = node.Data.Properties?
                .FirstOrDefault(p => (DataUtils.GetPropertyGroupId(p) == m_column.Id));
            if (property != null)
            {
                // Combines the property name with the localized format name; formats without a
                // format name keep just the property name.
                title = GetPropertyTitle(property.Name, property.Format);
            }
            return title;
        }

        /// <summary>
        /// Renders the column data.
        /// </summary>
        internal override bool Render()
        {
            // Starts true, so a column with no rows, or with no values to write, still counts as
            // rendered.
            var success = true;

            // Note: Some of the format are rendered a bit differently then others.
            // E.g. we use number formats instead of the raw value writing to the output file.
            // The reason is that the classic Excel prevents the conversion of the real
            // value types into a text. Also we cannot analyze the content of a text value type it order
            // to determine its original type, for example date or number.

            // Process all map topics
            var columnIndex = m_column.ColumnIndex;
            // Each key is the target row index, and each value is the set of nodes that share that
            // row.
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;

                // Takes the first node in the row that has any properties at all; only that node
                // is searched for this column's group, and later nodes in the row are not checked.
                var node = pair.Value.FirstOrDefault((n) => n.Data?.Properties?.Any()==true);
                if (node != null)
                {
                    var property = node.Data.Properties
                        .FirstOrDefault(p => (DataUtils.GetPropertyGroupId(p) == m_column.Id));
                    // Skips properties without a value, which leaves the cell untouched rather
                    // than writing an empty string.
                    if ((property != null) && property.HasValue)
                    {
                        // The Convert calls below can throw on values that don't match the
                        // declared format; the catch block writes the display text for those cells
                        // instead.
                        try
                        {
                            switch (property.Format)
                            {
                                // These formats are already text, so their formatted display value
                                // is written as it is.
                                case PropertyFormat.Masked:
                                case PropertyFormat.PickList:
                                case PropertyFormat.Text:
                                    {
                                        var realValue = property.DisplayValue;
                                        success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        break;
                                    }
                                case PropertyFormat.MultiLineText:
                                    {
                                        // Uses the raw string when the value is a string, which
                                        // keeps its line breaks; any other value type falls back
                                        // to the display text.
                                        var realValue = ((property.Value is string) ? property.Value.ToString() : property.DisplayValue);
                                        success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        break;
                                    }
                                case PropertyFormat.Path:
                                    {
                                        var realValue = property.DisplayValue;
                                        // With link support the cell gets both text and a
                                        // hyperlink to the same path; the && means the hyperlink
                                        // is not tried if the text write fails.
                                        if (m_writer.SupportsLinks)
                                        {
                                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue)
                                                && m_writer.SetCellHyperlinkValue(rowIndex, columnIndex, realValue);
                                        }
                                        else
                                        {
                                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        }
                                        break;
                                    }
                                case PropertyFormat.Decimal:
                                    {
                                        // Written as a real number with no number format (null),
                                        // so the cell keeps a numeric type.
                                        var realValue = Convert.ToDouble(property.Value);
                                        success = m_writer.SetCellRealValue(rowIndex, columnIndex, realValue, null);
                                        break;
                                    }
                                case PropertyFormat.Integer:
                                    {
                                        // Convert.ToInt32 rounds a fractional value to the nearest
                                        // even integer, so 2.5 becomes 2 and 3.5 becomes 4; a
                                        // value past the Int32 range throws OverflowException and
                                        // ends up as display text.
                                        var realValue = Convert.ToInt32(property.Value);
                                        success = m_writer.SetCellRealValue(rowIndex, columnIndex, realValue, null);
                                        break;
                                    }
                                case PropertyFormat.Percentage:
                                    {
                                        // The options cast gives null when the options are missing
                                        // or of another type, and then the default number of
                                        // decimal places applies.
                                        var formattingOption = property.FormattingOptions as TopicData.Property.PercentageFormattingOptions;
                                        var realValue = Convert.ToDouble(property.Value);
                                        success = m_writer.SetCellPercentageValue(rowIndex, columnIndex, realValue,
                                            formattingOption?.DecimalPlaces ??
                                            TopicData.Property.PercentageFormattingOptions.DefaultDecimalPlaces);
                                        break;
                                    }
                                case PropertyFormat.Boolean:
                                    {
                                        var realValue = Convert.ToBoolean(property.Value);
                                        success = m_writer.SetCellBooleanValue(rowIndex, columnIndex, realValue);
                                        break;
                                    }
                                case PropertyFormat.Color:
                                    {
                                        // FromArgb(255, …) forces full opacity whatever the stored
                                        // alpha bits are; a stored 0x00FF8000 becomes an opaque
                                        // colour with R=255, G=128, B=0 and the text "#FF8000".
                                        var value = Convert.ToInt32(property.Value);
                                        var backgroundColor = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(value));
                                        // The text colour is taken from the background colour so
                                        // the hex text stays readable once the cell is filled.
                                        var textColor = GraphicsUtils.GetContrastBW(backgroundColor);
                                        var realValue = GetColorHexTitle(backgroundColor);
                                        success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        // Fill and text colours are added only for the Graphic
                                        // representation, only when the writer supports colours,
                                        // and only after the text write succeeded; otherwise the
                                        // cell holds just the hex text.
                                        if ((m_settings.Properties?.RepresentationType == ExportType.Graphic) &&
                                            m_writer.SupportsColors && success)
                                        {
                                            success = m_writer.SetCellBackgroundColor(rowIndex, columnIndex, backgroundColor)
                                                && m_writer.SetCellTextColor(rowIndex, columnIndex, textColor);
                                        }
                                        break;
                                    }
                                case PropertyFormat.Currency:
                                    {
                                        var formattingOption = property.FormattingOptions as TopicData.Property.CurrencyFormattingOptions;
                                        // Without currency options there is no symbol or layout to
                                        // apply, so the display text is written instead.
                                        if (formattingOption != null)
                                        {
                                            var realValue = Convert.ToDouble(property.Value);
                                            var currencyInfo = new CurrencyFormat
                                            {
                                                Symbol = formattingOption.CurrencySymbol,
                                                DecimalPaces = formattingOption.DecimalPlaces,
                                                PositiveRepresentation = formattingOption.PositiveRepresentation,
                                                NegativeRepresentation = formattingOption.NegativeRepresentation
                                            };
                                            success = m_writer.SetCellCurrencyValue(rowIndex, columnIndex, realValue, currencyInfo);
                                        }
                                        else
                                        {
                                            var realValue = property.DisplayValue;
                                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        }
                                        break;
                                    }
                                case PropertyFormat.Date:
                                case PropertyFormat.Time:
                                case PropertyFormat.DateAndTime:
                                    {
                                        // DateAndTime is the default here; Date and Time replace
                                        // it below.
                                        var dateTimeFormat = GridDateTimeFormat.DateAndTime;
                                        var realValue = Convert.ToDateTime(property.Value);
                                        if (property.Format == PropertyFormat.Date)
                                        {
                                            // Date drops the time part, so a value at 14:30
                                            // becomes midnight of the same day; Time keeps the
                                            // full DateTime and only changes how it is shown.
                                            realValue = realValue.Date;
                                            dateTimeFormat = GridDateTimeFormat.Date;
                                        }
                                        else if (property.Format == PropertyFormat.Time)
                                        {
                                            dateTimeFormat = GridDateTimeFormat.Time;
                                        }
                                        var dateTimeValue = realValue;
                                        success = m_writer.SetCellDateValue(rowIndex, columnIndex, dateTimeValue, dateTimeFormat);
                                        break;
                                    }
                                case PropertyFormat.List:
                                    {
                                        // List values are written as their display text.
                                        var realValue = property.DisplayValue;
                                        success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                                        break;
                                    }
                                // Formats without a case write nothing and leave success
                                // unchanged.
                                default: break;
                            }
                        }
                        catch (Exception ex) when (ex is FormatException
                            || ex is OverflowException || ex is InvalidCastException)
                        {
                            // Only FormatException, OverflowException and InvalidCastException
                            // from a typed conversion end up here; the display text becomes the
                            // cell's text value, and other exceptions propagate.
                            var realValue = property.DisplayValue;
                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, realValue);
                        }
                        // Stops at the first failed write, so the rows before it stay written and
                        // the rows after it are not processed.
                        if (!success)
                        {
                            break;
                        }
                    }
                }
            }
            // True only if every attempted write succeeded.
            return success;
        }

        #endregion

        #region Additional methods

        /// <summary>
        /// Writes only R, G and B as two-digit uppercase hex and ignores alpha; for example R=255,
        /// G=128, B=0 gives "#FF8000".
        /// </summary>
        internal static string GetColorHexTitle(Color color)
        {
            return string.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B);
        }

        /// <summary>
        /// Maps a format to its localized name. PickList uses the List resource, Decimal uses the
        /// Real resource and Path uses the file-or-folder-link resource. Formats without a case,
        /// such as List, return an empty string.
        /// </summary>
        internal static string GetPropertyFormatTitle(PropertyFormat format)
        {
            var title = string.Empty;

            switch (format)
            {
                case PropertyFormat.Text: title = Resources.PropertyFormat_Text; break;
                case PropertyFormat.Color: title = Resources.PropertyFormat_Color; break;
                case PropertyFormat.Date: title = Resources.PropertyFormat_Date; break;
                case PropertyFormat.Time: title = Resources.PropertyFormat_Time; break;
                case PropertyFormat.DateAndTime: title = Resources.PropertyFormat_DateAndTime; break;
                case PropertyFormat.Masked: title = Resources.PropertyFormat_MaskedField; break;
                case PropertyFormat.MultiLineText: title = Resources.PropertyFormat_MultiLineText; break;
                case PropertyFormat.Boolean: title = Resources.PropertyFormat_Boolean; break;
                case PropertyFormat.Integer: title = Resources.PropertyFormat_Integer; break;
                case PropertyFormat.Currency: title = Resources.PropertyFormat_Currency; break;
                case PropertyFormat.Percentage: title = Resources.PropertyFormat_Percentage; break;
                case PropertyFormat.Path: title = Resources.PropertyFormat_FileOrFolderLink; break;
                case PropertyFormat.PickList: title = Resources.PropertyFormat_List; break;
                case PropertyFormat.Decimal: title = Resources.PropertyFormat_Real; break;
                default: break;
            }
            return title;
        }

        /// <summary>
        /// Formats the name and the format name through the ColumnTitle_Property_Format resource;
        /// when the format name is empty, the plain name is returned unchanged.
        /// </summary>
        internal static string GetPropertyTitle(string title, PropertyFormat format)
        {
            var formatTitle = GetPropertyFormatTitle(format);
            if (!string.IsNullOrEmpty(formatTitle))
            {
                return string.Format(Resources.ColumnTitle_Property_Format, title, formatTitle);
            }
            return title;
        }

        /// <summary>
        /// Does the same as GetPropertyTitle but uses the ColumnTitle_Property_ShortFormat
        /// resource, and it also falls back to the plain name when there is no format name.
        /// </summary>
        internal static string GetPropertyShortTitle(string title, PropertyFormat format)
        {
            var formatTitle = GetPropertyFormatTitle(format);
            if (!string.IsNullOrEmpty(formatTitle))
            {
                return string.Format(Resources.ColumnTitle_Property_ShortFormat, title, formatTitle);
            }
            return title;
        }

        #endregion
    }
}
