/*
 * Builds a spreadsheet workbook in memory from grid data and saves it to the path given at
 * construction. Initialize must run first: it creates the workbook, and every header, cell and
 * style method then works on its first worksheet, logging any library exception through Logger and
 * returning false instead of throwing. When a header row is enabled, row 0 holds the column titles
 * and every data row index, including hyperlink targets on the same sheet, is shifted down by one.
 * Note sheets are appended as extra worksheets loaded from plain text or HTML. FinalizeAsync fits
 * column widths and row heights around the cell contents and anchored pictures, realigns the
 * pictures inside their cells, saves the file and disposes the workbook.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.IO;

using Elnerex.IO.Log;
using Elnerex.AddInLibrary.Data;

using Aspose.Cells;
using Aspose.Cells.Drawing;

using Elnerex.IO.Properties;


namespace Elnerex.IO.Grid.Excel
{
    /// <summary>
    /// Concrete grid writer connected to a spreadsheet document.
    /// </summary>
    internal class ExcelWriter: ExcelBase, IGridWriter, IDisposable
    {
        /// <summary>
        /// The static constructor runs once, before the first instance is created or any static
        /// member is used, so ExcelDataManager.Manager is called before this class builds any
        /// workbook.
        /// </summary>
        static ExcelWriter() { ExcelDataManager.Manager(); }

        /// <summary>
        /// Constructor
        /// </summary>
        internal ExcelWriter(string filePath): base() 
        {
            // The path is only stored here; nothing is written until FinalizeAsync saves the
            // workbook to it.
            m_filePath = filePath;
        }
        /// <summary>
        /// The save target used by FinalizeAsync; the constructor replaces this empty default with
        /// its argument.
        /// </summary>
        protected string m_filePath = string.Empty;

        /// <summary>
        /// The current logger instance.
        /// </summary>
        internal ILogger Logger { get; set; }

        #region IDisposable
        /// <summary>
        /// Dispose of object.
        /// </summary>
        public void Dispose() { Dispose(true); }
        #endregion

        #region IGridWriter

        /// <summary>
        /// Indicates whether supports images
        /// </summary>
        public virtual bool SupportsImages { get { return true; } }

        /// <summary>
        /// Indicates whether supports colors
        /// </summary>
        public virtual bool SupportsColors { get { return true; } }

        /// <summary>
        /// Indicates whether supports fonts
        /// </summary>
        public virtual bool SupportsFonts { get { return true; } }

        /// <summary>
        /// Indicates whether supports links
        /// </summary>
        public virtual bool SupportsLinks { get { return true; } }

        /// <summary>
        /// Indicates whether supports sheets
        /// </summary>
        public virtual bool SupportsSheets { get { return true; } }

        /// <summary>
        /// Indicates whether supports cell comments
        /// </summary>
        public virtual bool SupportsCellComment { get { return true; } }

        /// <summary>
        /// Initialize grid with a columns header row option.
        /// </summary>
        public virtual void Initialize(string name, bool columnsHeader)
        {
            // Every cell method reads this flag to decide whether to add one to the row index, so
            // changing it after cells were written would mix shifted and unshifted rows.
            m_columnsHeader = columnsHeader;

            // A new Workbook starts with one default worksheet, and that sheet is the one all
            // other methods address as Worksheets[0].
            m_workbook = new Workbook();

            Worksheet worksheet = m_workbook.Worksheets[0];

            // CreateSafeSheetName adjusts the given name so the library accepts it as a sheet
            // name; the stored Name is what SetCellHyperlinkToCellValue compares target sheets
            // against.
            worksheet.Name = CellsHelper.CreateSafeSheetName(name);

            // Freeze the header row for non-transposed grid.
            if (m_columnsHeader)
                worksheet.FreezePanes(1, 0, 1, 0);
        }

        /// <summary>
        /// Set default text style
        /// </summary>
        public void SetDefaultTextStyle(HorizontalTextAlignment? horizontalAlignment, VerticalTextAlignment? verticalAlignment, bool? wrapped)
        {
            // Unlike the per-cell setters there is no try block here, so if Initialize has not
            // run, m_workbook is null and the exception reaches the caller.
            var worksheet = m_workbook.Worksheets[0];

            var rangeStyle = m_workbook.CreateStyle();
            // The StyleFlag marks which properties of rangeStyle are copied onto the cells; only
            // the flags set below are applied, so a null argument leaves that property of every
            // cell as it was.
            var rangeStyleFlag = new StyleFlag();
            if (horizontalAlignment != null)
            {
                SetHorizontalAlignment(rangeStyle, horizontalAlignment.Value);
                rangeStyleFlag.HorizontalAlignment = true;
            }
            if (verticalAlignment != null)
            {
                SetVerticalAlignment(rangeStyle, verticalAlignment.Value);
                rangeStyleFlag.VerticalAlignment = true;
            }
            if (wrapped != null)
            {
                rangeStyle.IsTextWrapped = wrapped.Value;
                rangeStyleFlag.WrapText = true;
            }
            // The style is applied across the whole Cells collection of the sheet; per-cell
            // setters called afterwards read each cell's style and change only their own property,
            // so these defaults survive in the parts they leave alone.
            worksheet.Cells.ApplyStyle(rangeStyle, rangeStyleFlag);
        }

        /// <summary>
        /// Set the column's header title.
        /// </summary>
        public bool SetHeaderTitle(int column, string title)
        {
            // Without a header row there is no title cell, so the method reports false without
            // touching the sheet; every SetHeader method starts with this same guard.
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    // Header cells always sit in sheet row 0, and the column index is used as
                    // given, without any shift.
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    // The title is assigned through Value directly, while the data setters below
                    // go through PutValue.
                    worksheet.Cells[row, column].Value = title;
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Set the column's header background color.
        /// </summary>
        public bool SetHeaderBackgroundColor(int column, Color color)
        {
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    // GetStyle returns the cell's style for editing; the change only takes effect
                    // once SetStyle writes it back, which is why each styling method ends with
                    // SetStyle.
                    var style = cell.GetStyle();
                    // A solid pattern is what makes ForegroundColor show as the fill colour of the
                    // cell.
                    style.Pattern = BackgroundType.Solid;
                    style.ForegroundColor = color;

                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Set the column's header text color.
        /// </summary>
        public bool SetHeaderTextColor(int column, Color color)
        {
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    var style = cell.GetStyle();
                    // Only the font colour of the header cell changes; the fill set by
                    // SetHeaderBackgroundColor is kept because the existing style is edited, not
                    // replaced.
                    style.Font.Color = color;

                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }

            return result;
        }

        /// <summary>
        /// Set the column's header border color.
        /// </summary>
        public bool SetHeaderBorderColor(int column, Color color)
        {
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    var style = cell.GetStyle();
                    // All four edges get the same colour with a Medium line, heavier than the Thin
                    // line SetCellBorderColor uses for data cells.
                    var borders = new[] { BorderType.LeftBorder, BorderType.RightBorder, BorderType.TopBorder, BorderType.BottomBorder };
                    foreach (var border in borders)
                    {
                        style.Borders[border].Color = color;
                        style.Borders[border].LineStyle = CellBorderType.Medium;
                    }
                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Set the column's header font.
        /// </summary>
        /// <param name="column"></param>
        /// <param name="fontFamilyName">If null the font name is not changed.</param>
        /// <param name="fontSize">If null the font size is not changed.</param>
        /// <returns></returns>
        public bool SetHeaderFont(int column, string fontFamilyName = null, float? fontSize = null)
        {
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    var style = cell.GetStyle();
                    // A null or empty family name leaves the current font name unchanged.
                    if (!string.IsNullOrEmpty(fontFamilyName))
                        style.Font.Name = fontFamilyName;
                    // The cast truncates toward zero, so 10.6 becomes 10 here, whereas SetFont,
                    // used by the other font methods, rounds it to 11.
                    if (fontSize != null)
                        style.Font.Size = (int)fontSize;

                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Set the column's header font style.
        /// </summary>
        /// <param name="column"></param>
        /// <param name="isBold">If null the font bold style is not changed.</param>
        /// <param name="isItalic">If null the font italic style is not changed.</param>
        /// <param name="isStrikeout">If null the font strikeout style is not changed.</param>
        /// <param name="isUnderline">If null the font underline style is not changed.</param>
        /// <returns></returns>
        public bool SetHeaderFontStyle(int column,
            bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null)
        {
            bool result = m_columnsHeader;
            if (result)
            {
                try
                {
                    int row = 0;
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    var style = cell.GetStyle();
                    // Name, size and colour are passed as null, so SetFont only touches the four
                    // style switches that were given.
                    SetFont(style, null, null, isBold, isItalic, isStrikeout, isUnderline, null);

                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Sets a text cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool SetCellTextValue(int row, int column, string value)
        {
            bool result = true;
            try
            {
                // With a header row, data row 0 lands in sheet row 1 below the titles; without one
                // the index is used as is. Every data setter below applies this same shift.
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                worksheet.Cells[row, column].PutValue(value);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets an integer cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool SetCellIntegerValue(int row, int column, int value)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                // The int overload of PutValue stores a number, not text, so the cell can take
                // part in calculations and numeric sorting.
                worksheet.Cells[row, column].PutValue(value);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a real number cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="formatDecimalPaces">If null, the real number format is not changed.</param>
        public bool SetCellRealValue(int row, int column, double value, int? formatDecimalPaces)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                // The style is fetched before PutValue and written back after the number format is
                // set, so the value and its display format end up together on the cell.
                var style = cell.GetStyle();
                cell.PutValue(value);
                // With formatDecimalPaces null, SetNumericFormat changes nothing and the cell
                // keeps its current number format; 0 and 2 map to built-in formats and other
                // counts to a custom format string.
                SetNumericFormat(style, formatDecimalPaces);

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets an integer percentage cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="formatDecimalPaces">If null, two decimal places are used.</param>
        public bool SetCellPercentageValue(int row, int column, int value, int? formatDecimalPaces)
        {
            // Dividing by 100.0 rather than 100 keeps the fraction: 25 becomes 0.25, shown as
            // 25.00% with the default two decimals, whereas integer division would give 0.
            return SetCellPercentageValue(row, column, value / 100.0, formatDecimalPaces);
        }

        /// <summary>
        /// Sets a real number percentage cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="formatDecimalPaces">If null, two decimal places are used.</param>
        public bool SetCellPercentageValue(int row, int column, double value, int? formatDecimalPaces)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                // The value is stored as a fraction and the percentage format multiplies it by 100
                // for display, so 0.125 with null or 2 decimal places shows as 12.50%.
                cell.PutValue(value);
                // Unlike SetCellRealValue, a null count still sets a format here, because
                // SetPercentageFormat falls back to two decimals.
                SetPercentageFormat(style, formatDecimalPaces);

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a real number currency cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="format">If null the currency format is generic.</param>
        public bool SetCellCurrencyValue(int row, int column, double value, AddInLibrary.Data.CurrencyFormat format = null)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                cell.PutValue(value);
                // A null format selects the built-in currency number format; otherwise a custom
                // format string is built from the CurrencyFormat object.
                SetCurrencyFormat(style, format);

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a date cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="format"></param>
        public virtual bool SetCellDateValue(int row, int column, DateTime value, GridDateTimeFormat format)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                cell.PutValue(value);
                // SetDateFormat chooses how the stored date is displayed; a format value outside
                // its three cases leaves the cell's number format as it was.
                SetDateFormat(style, format);

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a boolean cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool SetCellBooleanValue(int row, int column, bool value)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                // The bool overload of PutValue stores a logical value rather than the text of
                // true or false.
                worksheet.Cells[row, column].PutValue(value);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets an image cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="value"></param>
        /// <param name="size_mm"></param>
        /// <param name="offset_mm"></param>
        /// <returns></returns>
        public bool SetCellImageValue(int row, int column, Stream value,
            SizeF? size_mm, PointF? offset_mm)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);

                var worksheet = m_workbook.Worksheets[0];
                // The two 100 arguments are the width and height scale in percent, so the picture
                // is first placed at its natural size; Add returns the index of the new picture in
                // the sheet's Pictures collection.
                var index = worksheet.Pictures.Add(row, column, value, 100, 100);
                // A negative index counts as failure and skips the sizing and offset step.
                result = (index >= 0);
                if (result)
                {
                    // Assign the size and the offset if specified.
                    if (size_mm != null || offset_mm != null)
                    {
                        var picture = worksheet.Pictures[index];
                        if (size_mm != null)
                        {
                            // Millimetres are divided by 10 to give centimetres: a size of 25.4 by
                            // 10 mm becomes 2.54 by 1 cm.
                            picture.WidthCM = size_mm.Value.Width / 10.0f; // Aspose internally work with cm.
                            picture.HeightCM = size_mm.Value.Height / 10.0f;
                        }
                        if (offset_mm != null)
                        {
                            // The offset moves the picture from the corner of its anchor cell;
                            // AutoFit later adds one common offset to all pictures of a cell when
                            // its alignment matches a handled case, so their positions relative to
                            // each other are kept.
                            picture.LeftCM = offset_mm.Value.X / 10.0f;
                            picture.TopCM = offset_mm.Value.Y / 10.0f;
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a hyperlink cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="url"></param>
        /// <returns></returns>
        public bool SetCellHyperlinkValue(int row, int column, string url)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                // The link covers a 1 by 1 area, just this cell, and the url string is handed to
                // the library unchanged as the address.
                worksheet.Hyperlinks.Add(row, column, 1, 1, url);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a hyperlink cell value.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="targetRow"></param>
        /// <param name="targetColumn"></param>
        /// <param name="targetSheet">If null the target sheet is the current sheet.</param>
        /// <returns></returns>
        public bool SetCellHyperlinkToCellValue(int row, int column, int targetRow, int targetColumn, string targetSheet = null)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];

                // A null target means the current sheet, whose name then matches and triggers the
                // header shift below.
                targetSheet = targetSheet ?? worksheet.Name;
                // Only rows on the first sheet get the header offset; rows on note sheets added by
                // SetCellNoteSheet or SetCellNoteFileSheet are used as given. With a header,
                // target row 3, column 1 on the same sheet becomes row 4, which CellIndexToName
                // turns into B5.
                targetRow = (m_columnsHeader && targetSheet == worksheet.Name ? targetRow + 1 : targetRow);

                string cellAddress = CellsHelper.CellIndexToName(targetRow, targetColumn);
                // The sheet name is wrapped in single quotes so a name containing spaces still
                // forms an internal reference, such as 'Data'!B5.
                string url = "'" + targetSheet + "'!" + cellAddress;
                worksheet.Hyperlinks.Add(row, column, 1, 1, url);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }


        /// <summary>
        /// Sets the specified cell comments
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="htmlCommentsNote"></param>
        /// <returns></returns>
        public bool SetCellComments(int row, int column, string htmlCommentsNote)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                // Comments.Add creates a comment anchored at the shifted cell and returns its
                // index, which is used to fetch the object that is filled in below.
                int commentIndex = worksheet.Comments.Add(row, column);
                Comment comment = worksheet.Comments[commentIndex];
                // HtmlNote takes the text as HTML markup, so formatting in the note is kept;
                // AutoSize lets the comment box grow to fit its content.
                comment.HtmlNote = htmlCommentsNote;
                comment.AutoSize = true;
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }
        
        /// <summary>
        /// Sets a new sheet with the note content from the specified file path.
        /// </summary>
        /// <param name="notePath"></param>
        /// <param name="sheetName"></param>
        /// <param name="format"></param>
        /// <returns></returns>
        public bool SetCellNoteFileSheet(string notePath, ref string sheetName, NoteContentFormat format)
        {
            bool result = true;
            try
            {
                // The file is read with Encoding.Default, while SetCellNoteSheet passes UTF-8
                // because it produces its own bytes with UTF-8.
                var loadOptions = BuildNoteLoadOptions(format, Encoding.Default);

                // The note is loaded into a separate workbook; only its first worksheet is copied
                // into the output.
                var notebook = new Workbook(notePath, loadOptions);

                // Add appends a new empty worksheet to the output workbook and returns its index,
                // so the first worksheet used by the cell methods stays first.
                int newSheetIndex = m_workbook.Worksheets.Add();

                var newWorksheet = m_workbook.Worksheets[newSheetIndex];
                // The ref parameter is overwritten with the name actually given to the sheet,
                // which can differ from the request when it clashes or needs adjusting; a caller
                // needs this value to link to the sheet, for example through
                // SetCellHyperlinkToCellValue.
                sheetName = BuildUniqueSheetName(sheetName);
                newWorksheet.Name = sheetName;

                // Copy fills the new sheet with the cells of the note's first sheet.
                newWorksheet.Copy(notebook.Worksheets[0]);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets a new sheet with the note content from the specified content.
        /// </summary>
        /// <param name="noteContent"></param>
        /// <param name="sheetName"></param>
        /// <param name="format"></param>
        /// <returns></returns>
        public bool SetCellNoteSheet(string noteContent, ref string sheetName, NoteContentFormat format)
        {
            bool result = true;
            try
            {
                // A null content becomes an empty string, and the text is turned into UTF-8 bytes,
                // matching the encoding handed to the loader on the next line.
                using (var memoryStream = new MemoryStream(Encoding.UTF8.GetBytes(noteContent ?? string.Empty)))
                {
                    // The same load options as for a file are built, differing only in the
                    // encoding.
                    var loadOptions = BuildNoteLoadOptions(format, Encoding.UTF8);

                    var notebook = new Workbook(memoryStream, loadOptions);

                    int newSheetIndex = m_workbook.Worksheets.Add();

                    var newWorksheet = m_workbook.Worksheets[newSheetIndex];
                    // The same unique-name step as SetCellNoteFileSheet runs, and the caller
                    // receives the final name through the ref parameter.
                    sheetName = BuildUniqueSheetName(sheetName);
                    newWorksheet.Name = sheetName;

                    newWorksheet.Copy(notebook.Worksheets[0]);
                }
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell background color
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        public bool SetCellBackgroundColor(int row, int column, Color color)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                // Data cells use the same solid fill as header cells, so ForegroundColor shows as
                // the background.
                style.Pattern = BackgroundType.Solid;
                style.ForegroundColor = color;

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell text color.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        public bool SetCellTextColor(int row, int column, Color color)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                // Only the font colour is changed; other font settings of the cell stay as they
                // were.
                style.Font.Color = color;

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell border color.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        public bool SetCellBorderColor(int row, int column, Color color)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                var borders = new[] { BorderType.LeftBorder, BorderType.RightBorder, BorderType.TopBorder, BorderType.BottomBorder };
                foreach (var border in borders)
                {
                    style.Borders[border].Color = color;
                    // Data cells get a Thin border on all four edges, lighter than the Medium
                    // border used for header cells.
                    style.Borders[border].LineStyle = CellBorderType.Thin;
                }
                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell text alignment.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        public bool SetCellTextAlignment(int row, int column,
            HorizontalTextAlignment? horizontalAlignment, VerticalTextAlignment? verticalAlignment)
        {
            bool result = true;
            // With both alignments null there is nothing to change, and the method returns true
            // without reading the cell.
            if (horizontalAlignment != null || verticalAlignment != null)
            {
                try
                {
                    row = (m_columnsHeader ? row + 1 : row);
                    var worksheet = m_workbook.Worksheets[0];
                    var cell = worksheet.Cells[row, column];

                    var style = cell.GetStyle();
                    if (horizontalAlignment != null)
                        SetHorizontalAlignment(style, horizontalAlignment.Value);
                    if (verticalAlignment != null)
                        SetVerticalAlignment(style, verticalAlignment.Value);

                    cell.SetStyle(style);
                }
                catch (Exception ex)
                {
                    Logger?.LogException(ex);
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Sets the cell text indent.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="indent"></param>
        /// <returns></returns>
        public bool SetCellTextIndent(int row, int column, int indent)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                // AutoFit later overwrites this value for left-aligned cells that hold a value and
                // have pictures anchored in them.
                style.IndentLevel = indent;

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the cell text wrapped.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="wrapped"></param>
        /// <returns></returns>
        public bool SetCellTextWrapped(int row, int column, bool wrapped)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                var style = cell.GetStyle();
                // Wrapping lets text break into several lines; AutoFitRows in AutoFit then sizes
                // the row height to fit them.
                style.IsTextWrapped = wrapped;

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell font.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="fontFamilyName"></param>
        /// <param name="size"></param>
        /// <param name="isBold"></param>
        /// <param name="isItalic"></param>
        /// <param name="isStrikeout"></param>
        /// <param name="isUnderline"></param>
        public bool SetCellFontStyle(int row, int column,
            string fontFamilyName, float? size = null, bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];
    
                var style = cell.GetStyle();
                // Null arguments leave the matching font property alone, and the size is rounded
                // to whole points, so 10.6 becomes 11 and 10.4 becomes 10.
                SetFont(style, fontFamilyName, size, isBold, isItalic, isStrikeout, isUnderline, null);

                cell.SetStyle(style);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Sets the specified cell range font with the specified formatting parameters.
        /// </summary>
        /// <param name="row"></param>
        /// <param name="column"></param>
        /// <param name="fromPos">The range starting position.</param>
        /// <param name="toPos">The range end position.</param>
        /// <param name="fontFamilyName">If null, the default font is used.</param>
        /// <param name="size">If null, the default font size is used.</param>
        /// <param name="isBold">If null, the default bold property value is used.</param>
        /// <param name="isItalic">If null, the default italic property value is used.</param>
        /// <param name="isStrikeout">If null, the default strikeout property value is used.</param>
        /// <param name="isUnderline">If null, the default underline property value is used.</param>
        public bool SetCellRangeFontStyle(int row, int column, int fromPos, int toPos,
            string fontFamilyName, float? size = null, bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null,
            Color? textColor = null)
        {
            bool result = true;
            try
            {
                row = (m_columnsHeader ? row + 1 : row);
                var worksheet = m_workbook.Worksheets[0];
                var cell = worksheet.Cells[row, column];

                // Characters takes a start index and a length, so the inclusive positions fromPos
                // to toPos become a length of toPos - fromPos + 1: from 2 to 5 formats the four
                // characters at indices 2, 3, 4 and 5.
                var font = cell.Characters(fromPos, toPos - fromPos + 1).Font;
                // The font of the character run is changed in place, so no SetStyle call follows;
                // this is the only setter that passes a text colour to SetFont.
                SetFont(font, fontFamilyName, size, isBold, isItalic, isStrikeout, isUnderline, textColor);
            }
            catch (Exception ex)
            {
                Logger?.LogException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Finalize the grid, autofit the sheet contents and save the file.
        /// </summary>
        public virtual System.Threading.Tasks.Task<bool> FinalizeAsync(System.Threading.CancellationToken cancellationToken)
        {
            // The method runs synchronously and returns an already completed task, so a
            // cancellation exception is thrown from the call itself rather than stored in the
            // task.
            bool ret = true;

            // After a successful save the workbook is disposed and set to null, so a second call
            // finds nothing to save and returns true.
            if (null != m_workbook)
            {
                try
                {
                    // Execute autofit without altering anything on critical error.
                    try
                    {
                        // If AutoFit throws partway, the sheet keeps whatever sizes and picture
                        // positions it had set by then, and the file is still saved with them.
                        AutoFit();
                    }
                    catch (OperationCanceledException) { throw; }// Always handle cancellation.
                    catch (Exception ex)
                    {
                        // Only the error is logged here; the outer result stays true because
                        // fitting failures do not stop the save.
                        Logger?.LogException(ex, "Non critical error, execution continues.");
                    }

                    // Save the file if cancelation has not been requested.
                    cancellationToken.ThrowIfCancellationRequested();
                    // Save chooses the file format from the extension of m_filePath.
                    m_workbook.Save(m_filePath);

                    // We are done
                    Dispose(true);
                }
                catch (OperationCanceledException) { throw; }// Always handle cancellation.
                catch (Exception ex)
                {
                    // Any failure other than cancellation, including one from Save, is logged and
                    // reported as false; the workbook is then not disposed here and stays until
                    // Dispose is called.
                    Logger?.LogException(ex);
                    ret = false;
                }
            }

            // The result is wrapped in a finished task, since all work above has already completed
            // by this point.
            return System.Threading.Tasks.Task.FromResult(ret);
        }
        #endregion IGridWriter

        #region Protected Members
        /// <summary>
        /// Dispose of data members.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Setting the field to null after disposing makes later calls harmless, including the
            // public Dispose after FinalizeAsync has already released the workbook, because the
            // null-conditional call skips them.
            if (disposing)
            {
                m_workbook?.Dispose();
                m_workbook = null;
            }
        }

        #endregion //Protected Members

        #region Private Members
        /// <summary>
        /// Maps the three grid date formats onto built-in number format ids kept in
        /// ExcelCellFormat; any other value leaves style.Number untouched.
        /// </summary>
        private void SetDateFormat(Style style, GridDateTimeFormat format)
        {
            switch (format)
            {
                case GridDateTimeFormat.DateOnly:
                    style.Number = (int)ExcelCellFormat.PredefinedFormats.DateOnly; // Short date format.
                    break;
                case GridDateTimeFormat.TimeOnly:
                    style.Number = (int)ExcelCellFormat.PredefinedFormats.TimeOnly; // Short time format.
                    break;
                case GridDateTimeFormat.DateAndTime:
                    style.Number = (int)ExcelCellFormat.PredefinedFormats.DateAndTime; // General date time format.
                    break;
            }
        }

        /// <summary>
        /// Forwards to the Font overload with the style's font, so header and cell styling share
        /// the same rules for null arguments; the caller still has to write the style back with
        /// SetStyle.
        /// </summary>
        private void SetFont(Style style,
            string fontFamilyName, float? size, bool? isBold, bool? isItalic, bool? isStrikeout, bool? isUnderline,
            Color? textColor)
        {
            SetFont(style.Font, fontFamilyName, size, isBold, isItalic, isStrikeout, isUnderline, textColor);
        }

        /// <summary>
        /// Each argument is applied only when given: a null or empty name, or a null size, flag or
        /// colour, keeps the current value. Underline is on or off only, mapping true to a single
        /// underline and false to none.
        /// </summary>
        private void SetFont(Aspose.Cells.Font font,
            string fontFamilyName, float? size, bool? isBold, bool? isItalic, bool? isStrikeout, bool? isUnderline,
            Color? textColor)
        {
            if (!string.IsNullOrEmpty(fontFamilyName))
                font.Name = fontFamilyName;
            if (size != null)
                font.Size = (int)Math.Round(size.Value);
            if (isBold != null)
                font.IsBold = isBold.Value;
            if (isItalic != null)
                font.IsItalic = isItalic.Value;
            if (isStrikeout != null)
                font.IsStrikeout = isStrikeout.Value;
            if (isUnderline != null)
                font.Underline = (isUnderline.Value ? FontUnderlineType.Single : FontUnderlineType.None);
            if (textColor != null)
                font.Color = textColor.Value;
        }

        /// <summary>
        /// Translates the grid's horizontal alignment into the library's TextAlignmentType; values
        /// without a case leave the style's alignment as it was.
        /// </summary>
        private void SetHorizontalAlignment(Style style, HorizontalTextAlignment alignment)
        {
            switch (alignment)
            {
                case HorizontalTextAlignment.Left:
                    style.HorizontalAlignment = TextAlignmentType.Left;
                    break;
                case HorizontalTextAlignment.Center:
                    style.HorizontalAlignment = TextAlignmentType.Center;
                    break;
                case HorizontalTextAlignment.Right:
                    style.HorizontalAlignment = TextAlignmentType.Right;
                    break;
                case HorizontalTextAlignment.Justified:
                    style.HorizontalAlignment = TextAlignmentType.Justify;
                    break;
            }
        }

        /// <summary>
        /// Middle maps to Center, the library's value for vertical centring; values without a case
        /// leave the alignment unchanged.
        /// </summary>
        private void SetVerticalAlignment(Style style, VerticalTextAlignment alignment)
        {
            switch (alignment)
            {
                case VerticalTextAlignment.Top:
                    style.VerticalAlignment = TextAlignmentType.Top;
                    break;
                case VerticalTextAlignment.Middle:
                    style.VerticalAlignment = TextAlignmentType.Center;
                    break;
                case VerticalTextAlignment.Bottom:
                    style.VerticalAlignment = TextAlignmentType.Bottom;
                    break;
                case VerticalTextAlignment.Justified:
                    style.VerticalAlignment = TextAlignmentType.Justify;
                    break;
            }
        }
        /// <summary>
        /// Null leaves the format alone. 0 and 2 decimal places use built-in format ids, while any
        /// other count, for example 3, sets a custom format string built by ExcelCellFormat.
        /// </summary>
        private void SetNumericFormat(Style style, int? decimalPlaces)
        {
            if (decimalPlaces != null)
            {
                switch (decimalPlaces.Value)
                {
                    case 0:
                        style.Number = (int)ExcelCellFormat.PredefinedFormats.Numeric; // 0
                        break;
                    case 2:
                        style.Number = (int)ExcelCellFormat.PredefinedFormats.Numeric2Decimals; // 0.00
                        break;
                    default:
                        {
                            style.Custom = ExcelCellFormat.BuildCustomRealFormat(decimalPlaces.Value);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Null still sets a format here, two decimals, so a percentage stored as a fraction always
        /// gets a percentage display; 0 and 2 use built-in ids and other counts a custom string.
        /// </summary>
        private void SetPercentageFormat(Style style, int? decimalPlaces)
        {
            if (decimalPlaces == null)
                style.Number = (int)ExcelCellFormat.PredefinedFormats.Percentage2Decimals; // 0.00%
            else
            {
                switch (decimalPlaces.Value)
                {
                    case 0:
                        style.Number = (int)ExcelCellFormat.PredefinedFormats.Percentage; // 0%
                        break;
                    case 2:
                        style.Number = (int)ExcelCellFormat.PredefinedFormats.Percentage2Decimals; // 0.00%
                        break;
                    default:
                        {
                            style.Custom = ExcelCellFormat.BuildCustomPercentageFormat(decimalPlaces.Value);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// A null format uses the built-in currency id; any CurrencyFormat object is turned into a
        /// custom format string by ExcelCellFormat.
        /// </summary>
        private void SetCurrencyFormat(Style style, AddInLibrary.Data.CurrencyFormat format)
        {
            if (format == null)
                style.Number = (int)ExcelCellFormat.PredefinedFormats.Currency; // $#,##0;($#,##0);
            else
                style.Custom = ExcelCellFormat.BuildCustomCurrencyFormat(format);
        }

        /// <summary>
        /// Produces an acceptable sheet name that no sheet in the workbook uses yet. The adjusted
        /// proposal is tried first; while a sheet with that name exists, a counter starting at 1 is
        /// inserted through the SheetName_Format resource until a free name is found.
        /// </summary>
        private string BuildUniqueSheetName(string proposedSheetName)
        {
            proposedSheetName = CellsHelper.CreateSafeSheetName(proposedSheetName);
            var sheetName = proposedSheetName;
            int count = 0;
            while (m_workbook.Worksheets[sheetName] != null)
            {
                ++count;
                sheetName = string.Format(Resources.SheetName_Format, proposedSheetName, count);
                // When the numbered name exceeds c_maxSheetNameLength, the proposal is cut by
                // exactly the overflow: if the numbered name is 3 characters too long, the last 3
                // characters of the proposal are dropped and surrounding spaces trimmed before
                // formatting again. Math.Max keeps the cut length from going below zero.
                if (sheetName.Length > c_maxSheetNameLength)
                {
                    var prefix = proposedSheetName.Substring(0, Math.Max(proposedSheetName.Length - (sheetName.Length - c_maxSheetNameLength), 0)).Trim();
                    sheetName = string.Format(Resources.SheetName_Format, prefix, count);
                }
            }
            return sheetName;
        }

        #region Autofit Stuff

        /// <summary>
        /// Added once to every column width after rounding, so contents do not reach the column
        /// edge.
        /// </summary>
        private const double c_columnPaddingWidthInch = 0.07874015748031496; // 2 mm

        /// <summary>
        /// Returns the picture-type shapes whose upper-left anchor is exactly this cell; pictures
        /// that only extend into the cell from another anchor are not included. The query is lazy
        /// and reruns on each enumeration, so callers materialise it with ToList.
        /// </summary>
        private IEnumerable<Picture> GetPictures(int rowIndex, int columnIndex)
        {
            return (from p in m_workbook.Worksheets[0].Pictures
                    where p.Type == AutoShapeType.Picture &&
                        p.UpperLeftColumn == columnIndex &&
                        p.UpperLeftRow == rowIndex
                    select p);
        }

        /// <summary>
        /// Gets the picture rectange in inches
        /// </summary>
        private static RectangleF GetPictureRectangleInch(Picture p)
        {
            // The rectangle carries the picture's position and size as reported by the library in
            // inches, so it can be compared with GetColumnWidthInch and GetRowHeightInch values.
            return new RectangleF(
                (float)p.LeftInch,
                (float)p.TopInch,
                (float)p.WidthInch,
                (float)p.HeightInch);
        }

        /// <summary>
        /// Returns General for any alignment without a case, where SetHorizontalAlignment would
        /// instead leave the style untouched.
        /// </summary>
        private static TextAlignmentType ToAlignment(HorizontalTextAlignment alignment)
        {
            var result = TextAlignmentType.General;
            switch (alignment)
            {
                case HorizontalTextAlignment.Left:
                    result = TextAlignmentType.Left;
                    break;
                case HorizontalTextAlignment.Center:
                    result = TextAlignmentType.Center;
                    break;
                case HorizontalTextAlignment.Right:
                    result = TextAlignmentType.Right;
                    break;
                case HorizontalTextAlignment.Justified:
                    result = TextAlignmentType.Justify;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Returns load options for plain text or HTML; for any other format the result is null,
        /// and that null is what the Workbook constructor receives.
        /// </summary>
        private static LoadOptions BuildNoteLoadOptions(NoteContentFormat format, Encoding encoding)
        {
            LoadOptions loadOptions = null;
            switch(format)
            {
                case NoteContentFormat.Plain_Text:
                    {
                        // Together these settings keep each line of the text as a single text cell
                        // with its characters unchanged.
                        loadOptions = new TxtLoadOptions()
                        {
                            Encoding = encoding,
                            Separator = (char)0, // To avoid split the contents of grid cells in multiple columns!
                            LoadStyleStrategy = TxtLoadStyleStrategy.None,

                            // To avoid interpret the contents of the "Identifier" column as a date type and convert it to different string representation!
                            ConvertNumericData = false,
                            ConvertDateTimeData = false,
                        };
                        break;
                    }
                case NoteContentFormat.HTML:
                    {
                        // HTML notes keep their markup structure when loaded; only the encoding is
                        // set so the bytes are read as they were written.
                        loadOptions = new HtmlLoadOptions(LoadFormat.Html) { Encoding = encoding };
                        break;
                    }
            }
            return loadOptions;
        }

        /// <summary>
        /// Sizing runs in steps that depend on each other: a first column fit, indents that push
        /// left-aligned text past its pictures, a refit plus extra room for other pictures with
        /// rounding and padding, then row heights and picture placement. Only the first worksheet
        /// is handled; note sheets keep their own sizes.
        /// </summary>
        private void AutoFit()
        {
            var ws = m_workbook.Worksheets[0];

            // Execute autofit.
            var options = new AutoFitterOptions()
            {
                AutoFitMergedCellsType = AutoFitMergedCellsType.EachLine,
                OnlyAuto = true
            };

            // OnlyAuto limits fitting to rows and columns whose size has not been set explicitly,
            // and EachLine fits merged cells line by line.
            ws.AutoFitColumns(options);
            // MaxDataRow and MaxDataColumn are zero-based, so adding one gives the counts; on a
            // sheet without data they are -1, and the loops below run zero times.
            int rowsCount = ws.Cells.MaxDataRow + 1;
            int columnsCount = ws.Cells.MaxDataColumn + 1;

            bool reFit = false;
            Enumerable.Range(0, columnsCount).ForEach((columnIndex) =>
            {
                // Get charsPerInch computing the characters per inch of the this column.
                var columnWidth = ws.Cells.GetColumnWidth(columnIndex);
                var columnWidthInch = ws.Cells.GetColumnWidthInch(columnIndex);
                // GetColumnWidth is in characters and GetColumnWidthInch in inches, so their ratio
                // converts inches to characters for this column: 10 characters over 1 inch gives
                // 10 per inch.
                double charsPerInch = columnWidth / columnWidthInch; // Both should be positive

                // Set column indent width in chars for the column width fits pictures width in inches.
                Enumerable.Range(0, rowsCount).ForEach((rowIndex) =>
                {
                    var cell = ws.Cells[rowIndex, columnIndex];
                    // Only left-aligned cells holding a value get an indent, because their text
                    // starts at the left edge where the anchored pictures sit.
                    if (cell.Value != null && cell.GetStyle().HorizontalAlignment == TextAlignmentType.Left)
                    {
                        var pictures = GetPictures(rowIndex, columnIndex).ToList();

                        if (pictures.Any())
                        {
                            // Seeding with RectangleF.Empty puts the origin into the union, so the
                            // box spans from 0 to the farthest picture edge rather than only
                            // between the pictures.
                            var boundingRectangle = pictures.Aggregate(RectangleF.Empty, (prev, p)
                                => RectangleF.Union(prev, GetPictureRectangleInch(p)));

                            // Example: a bounding width of 0.5 inch in a column with 10 characters
                            // per inch gives an indent of 5, moving the text to the right of the
                            // pictures.
                            int indentChars = (int)Math.Round(boundingRectangle.Width * charsPerInch);

                            var style = cell.GetStyle();
                            style.IndentLevel = indentChars;

                            cell.SetStyle(style);

                            reFit = true; // Need to perform AutoFit again after this.
                        }
                    }
                });
            });
            // The indents widen the content, so columns are fitted again only when at least one
            // indent was set.
            if (reFit) ws.AutoFitColumns(options);

            // Set column width in inches for the column width fits its contents.
            Enumerable.Range(0, columnsCount).ForEach((columnIndex) =>
            {
                // Column width reference = MS Excel width + picture widths
                double cellWidthInch = ws.Cells.GetColumnWidthInch(columnIndex);
                // Holds the widest picture room needed by any row of this column; rows are
                // compared with Math.Max, not added up.
                float picturesWidthInch = 0.0f;

                Enumerable.Range(0, rowsCount).ForEach((rowIndex) =>
                {
                    var pictures = GetPictures(rowIndex, columnIndex).ToList();

                    if (pictures.Any())
                    {
                        var boundingRectangle = pictures.Aggregate(RectangleF.Empty, (prev, p)
                            => RectangleF.Union(prev, GetPictureRectangleInch(p)));

                        var cell = ws.Cells[rowIndex, columnIndex];

                        bool isCellWithValue = (cell.Value != null);
                        bool isCellWithValueAlignedCenter = isCellWithValue && cell.GetStyle().HorizontalAlignment == TextAlignmentType.Center;
                        bool isCellWithValueAlignedLeft = isCellWithValue && cell.GetStyle().HorizontalAlignment == TextAlignmentType.Left;

                        // Centre-aligned text gets twice the pictures' width added; left-aligned
                        // text with a value gets none, since its indent was already counted by the
                        // refit above; empty cells and other alignments get the pictures' width
                        // once.
                        if (isCellWithValueAlignedCenter)
                            picturesWidthInch = Math.Max(picturesWidthInch, boundingRectangle.Width * 2.0f);
                        else if (!isCellWithValueAlignedLeft)
                            picturesWidthInch = Math.Max(picturesWidthInch, boundingRectangle.Width);
                    }
                });

                // 72.0 is the size in points of a inch in Aspose Cells objetc model.
                // The width is rounded up to whole points and a column padding is added.
                double columnWidthInch = Math.Ceiling((cellWidthInch + picturesWidthInch) * 72.0) / 72.0 + c_columnPaddingWidthInch;
                // Example: 1.0 inch of fitted width plus 0.5 inch of pictures is 108 points,
                // already whole, so the column becomes 1.5 inch plus the padding, about 1.579
                // inch; 1.01 inch alone is 72.72 points, rounded up to 73, about 1.0139 inch
                // before padding.
                ws.Cells.SetColumnWidthInch(columnIndex, columnWidthInch);
            });

            // Set row height.
            ws.AutoFitRows(options);

            // Update Images Alignment.
            UpdateImagesAligment();
        }

        /// <summary>
        /// Moves each cell's pictures as one group to follow the cell's alignment, using the final
        /// row heights and column widths, which is why it runs last in AutoFit. Cells with a value
        /// only get a vertical shift, leaving the horizontal place to the text and its indent;
        /// empty cells are shifted both ways.
        /// </summary>
        private void UpdateImagesAligment()
        {
            // Set alignment for the pictures inside each cell!
            var ws = m_workbook.Worksheets[0];
            // The loop bounds come from the sheet's row and column collections rather than from
            // MaxDataRow and MaxDataColumn as in AutoFit.
            int rowsCount = ws.Cells.Rows.Count;
            int columnsCount = ws.Cells.Columns.Count;
            Enumerable.Range(0, columnsCount).ForEach((columnIndex) =>
            {
                Enumerable.Range(0, rowsCount).ForEach((rowIndex) =>
                {
                    var pictures = GetPictures(rowIndex, columnIndex).ToList();

                    if (pictures.Any())
                    {
                        var boundingRectangle = pictures.Aggregate(RectangleF.Empty, (prev, p)
                            => RectangleF.Union(prev, GetPictureRectangleInch(p)));

                        // Row height and column width are read after all fits, in inches like the
                        // picture box they are compared with.
                        double rowHeightInch = ws.Cells.GetRowHeightInch(rowIndex);
                        double columnWidthInch = ws.Cells.GetColumnWidthInch(columnIndex);
                        // The offset starts at zero, so an alignment without a case below, such as
                        // General, leaves the pictures where they are.
                        PointF offsetInch = new PointF();

                        var cell = ws.Cells[rowIndex, columnIndex];
                        if (cell.Value != null)
                        {
                            switch (cell.GetStyle().VerticalAlignment)
                            {
                                case TextAlignmentType.Bottom:
                                    // Moves the group so its bottom edge lands on the bottom of
                                    // the row.
                                    offsetInch.Y = (float)rowHeightInch - boundingRectangle.Bottom;
                                    break;
                                case TextAlignmentType.Center:
                                    // Example: in a 0.5 inch row, a box from 0 to 0.2 inch moves
                                    // down by 0.25 - 0.1 = 0.15 inch, centring the group
                                    // vertically.
                                    offsetInch.Y = (float)(rowHeightInch / 2.0) - (boundingRectangle.Y + boundingRectangle.Height / 2);
                                    break;
                                case TextAlignmentType.Justify:
                                case TextAlignmentType.Top:
                                    // Justify is treated like Top: the box's top edge is moved to
                                    // 0.
                                    offsetInch.Y = 0.0f - boundingRectangle.Top;
                                    break;
                            }
                        }
                        else
                        {
                            // Empty cells use the same vertical rules as cells with a value before
                            // the horizontal step below.
                            switch (cell.GetStyle().VerticalAlignment)
                            {
                                case TextAlignmentType.Bottom:
                                    offsetInch.Y = (float)rowHeightInch - boundingRectangle.Bottom;
                                    break;
                                case TextAlignmentType.Center:
                                    offsetInch.Y = (float)(rowHeightInch / 2.0) - (boundingRectangle.Y + boundingRectangle.Height / 2);
                                    break;
                                case TextAlignmentType.Justify:
                                case TextAlignmentType.Top:
                                    offsetInch.Y = 0.0f - boundingRectangle.Top;
                                    break;
                            }

                            // Horizontal placement applies only to empty cells: Center uses half
                            // the column width minus the box centre, Left and Justify move the
                            // left edge to 0, and Right puts the box's right edge at the column
                            // width.
                            switch (cell.GetStyle().HorizontalAlignment)
                            {
                                case TextAlignmentType.Center:
                                    offsetInch.X = (float)(columnWidthInch / 2.0) - (boundingRectangle.X + boundingRectangle.Width / 2);
                                    break;
                                case TextAlignmentType.Left:
                                case TextAlignmentType.Justify:
                                    offsetInch.X = 0.0f - boundingRectangle.Left;
                                    break;
                                case TextAlignmentType.Right:
                                    offsetInch.X = (float)columnWidthInch - boundingRectangle.Right;
                                    break;
                            }
                        }
                        // The same offset is added to every picture anchored in the cell, so their
                        // layout relative to each other is kept.
                        pictures.ForEach(p => { p.LeftInch += offsetInch.X; p.TopInch += offsetInch.Y; });
                    }
                });
            });
        }
        #endregion // Autofit stuff
        #endregion //Private Members

        #region Protected Data Members
        /// <summary>
        /// The spreadsheet document.
        /// </summary>
        protected Aspose.Cells.Workbook m_workbook;

        /// <summary>
        /// The document has columns header.
        /// </summary>
        protected bool m_columnsHeader;

        #endregion //Data Members

    }
}
