/*
 * Opens a spreadsheet workbook through Aspose.Cells, from a stream or a file path, and exposes its
 * worksheets as IGridReader objects that read single cells in typed forms. InitializeAsync must
 * succeed first; until then Sheets enumerates nothing and MaxColumnIndex and MaxRowIndex return 0.
 * Sheets wraps each worksheet in a SheetReader through SheetCollection, passing along the workbook
 * path and the same Logger. Most SheetReader cell getters catch exceptions, log them through
 * Logger when one is set, and return a neutral value (null, empty, 0, false or default) instead of
 * throwing.
 */
using Aspose.Cells;
using Elnerex.IO.Log;
using Elnerex.IO.Utilities;
using Elnerex.AddInLibrary.Data;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using SD = System.Drawing;

namespace Elnerex.IO.Grid.Excel
{
    internal class ExcelReader : ExcelBase, IWorkbookReader
    {
        /// <summary>
        /// Runs ExcelDataManager.Manager() once, before the first ExcelReader is created or any
        /// static member of the type is used.
        /// </summary>
        static ExcelReader()
        {
            ExcelDataManager.Manager();
        }

        /// <summary>
        /// Null until InitializeAsync loads it, and null again after Dispose; while it is null the
        /// workbook-level properties fall back to 0 or an empty sequence.
        /// </summary>
        protected Workbook m_workbook;
        /// <summary>
        /// When set, this is used instead of m_filePath in InitializeAsync.
        /// </summary>
        protected Stream m_dataStream;
        protected string m_filePath = string.Empty;
        internal ExcelReader(Stream dataStream)
        {
            m_dataStream = dataStream;
        }
        internal ExcelReader(string filePath)
        {
            m_filePath = filePath;
        }
        /// <summary>
        /// Optional; when null, failures are swallowed without a trace. Sheets copies its current
        /// value into each SheetCollection, so assigning it later does not reach sheets already
        /// handed out.
        /// </summary>
        internal ILogger Logger { get; set; }

        #region IDIsposable
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
        #region IWorkbookReadable

        /// <summary>
        /// Falls back to the name of the stream when it is a FileStream; any other stream type
        /// gives an empty string, and then GetCellValeAsHTML cannot resolve relative file links.
        /// </summary>
        public string Path
        {
            get => !string.IsNullOrEmpty(m_filePath) ? m_filePath : (m_dataStream as FileStream)?.Name ?? string.Empty;
        }

        /// <summary>
        /// Reads MaxColumn from the workbook settings, not the extent of used cells;
        /// SheetReader.ColumnsCount and RowsCount give the data extent of one sheet.
        /// </summary>
        public int MaxColumnIndex
        {
            get => m_workbook?.Settings.MaxColumn ?? 0;
        }

        public int MaxRowIndex
        {
            get => m_workbook?.Settings.MaxRow ?? 0;
        }

        /// <summary>
        /// Builds a new, lazily enumerated collection on every read; before InitializeAsync the
        /// worksheets are null and enumeration yields nothing.
        /// </summary>
        public IEnumerable<IGridReader> Sheets
        {
            get => new SheetCollection(m_workbook?.Worksheets, Path) { Logger = this.Logger };
        }


        /// <summary>
        /// Loads the workbook synchronously and returns an already completed task. A call made
        /// after a successful load returns true without reloading. When both are present, the
        /// stream is used rather than the path. Any exception from Aspose is logged and reported as
        /// false, and m_workbook stays null.
        /// </summary>
        public virtual Task<bool> InitializeAsync()
        {
            bool success = m_workbook != null;
            if (!success)
            {
                try
                {
                    if (m_dataStream != null)
                    {
                        m_workbook = new Workbook(m_dataStream);
                    }
                    else
                    {
                        m_workbook = new Workbook(m_filePath);
                    }
                    success = true;
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                    success = false;
                }
            }
            return Task.FromResult(success);
        }

        #endregion
        /// <summary>
        /// Only the workbook is released and cleared; m_dataStream is not closed here. Because
        /// m_workbook becomes null, a later InitializeAsync call tries to load the data again. With
        /// disposing false nothing happens.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                m_workbook?.Dispose();
                m_workbook = null;
            }
        }

        /// <summary>
        /// Each enumeration pass creates fresh SheetReader instances, so readers are never cached
        /// or shared between passes.
        /// </summary>
        internal class SheetCollection : IEnumerable<IGridReader>
        {
            private WorksheetCollection m_worksheets;
            private string m_path = string.Empty;

            internal SheetCollection(WorksheetCollection worksheets, string path)
            {
                m_worksheets = worksheets;
                m_path = path;
            }

            internal ILogger Logger { get; set; }

            #region IEnumerable<IGridReader>

            public IEnumerator<IGridReader> GetEnumerator()
            {
                if (m_worksheets is not null)
                {
                    foreach (Worksheet worksheet in m_worksheets)
                    {
                        yield return new SheetReader(worksheet, m_path) { Logger = this.Logger };
                    }
                }
            }
            #endregion

            #region IEnumerable
            IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
            #endregion
        }

        /// <summary>
        /// Reads one worksheet. Row and column arguments are zero-based indices passed straight to
        /// the Aspose Cells indexer.
        /// </summary>
        internal class SheetReader : IGridReader
        {
            private Worksheet m_worksheet;
            /// <summary>
            /// When null, text is parsed with the current culture's defaults. When set, parsing
            /// uses this culture with explicit NumberStyles flags that also accept thousands
            /// separators, exponents and trailing signs.
            /// </summary>
            private CultureInfo m_parseCultureInfo;
            private string m_path = string.Empty;

            internal SheetReader(Worksheet worksheet, string path)
            {
                m_worksheet = worksheet;
                m_path = path;
            }
            internal ILogger Logger { get; set; }

            #region IGridReader

            public string Name => m_worksheet.Name;

            /// <summary>
            /// MaxDataColumn is the zero-based index of the last column holding data, so an index
            /// of 4 gives 5 columns; RowsCount works the same way.
            /// </summary>
            public int ColumnsCount => m_worksheet.Cells.MaxDataColumn + 1;

            public int RowsCount => m_worksheet.Cells.MaxDataRow + 1;

            /// <summary>
            /// Classifies the cell first by its Aspose type and then, for numbers, by its number
            /// format. An exception is logged and gives Unknown, and a cell type not named in the
            /// switch also leaves Unknown.
            /// </summary>
            public GridValueType GetCellValueType(int row, int column)
            {
                GridValueType valueType = GridValueType.Unknown;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    Style style = cell.GetStyle();
                    switch (cell.Type)
                    {
                        case CellValueType.IsBool:
                            valueType = GridValueType.Bool;
                            break;
                        case CellValueType.IsDateTime:
                            var dt = cell.DateTimeValue;
                            // IsTimeOnly is tested first, so a value that passes both checks is
                            // reported as Time rather than Date.
                            valueType = dt.IsTimeOnly() ? GridValueType.Time :
                                dt.IsDateOnly() ? GridValueType.Date : GridValueType.DateTime;
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsUnknown:
                            valueType = GridValueType.Unknown;
                            break;
                        case CellValueType.IsNull:
                            valueType = GridValueType.Null;
                            break;
                        case CellValueType.IsNumeric:
                            // The built-in format ids decide first; a numeric cell that carries
                            // the predefined Text format is reported as String.
                            switch (style.Number)
                            {
                                case (int)ExcelCellFormat.PredefinedFormats.Currency:
                                case (int)ExcelCellFormat.PredefinedFormats.CurrencyRed:
                                case (int)ExcelCellFormat.PredefinedFormats.Currency2Decimals:
                                case (int)ExcelCellFormat.PredefinedFormats.CurrencyRed2Decimals:
                                    valueType = GridValueType.Currency;
                                    break;
                                case (int)ExcelCellFormat.PredefinedFormats.Percentage:
                                case (int)ExcelCellFormat.PredefinedFormats.Percentage2Decimals:
                                    valueType = GridValueType.Percentage;
                                    break;
                                case (int)ExcelCellFormat.PredefinedFormats.Text:
                                    valueType = GridValueType.String;
                                    break;
                                default:
                                    // Example: 42.0 gives Integer and 42.5 gives Double before any
                                    // custom format is examined.
                                    valueType = cell.DoubleValue.IsInteger() ? GridValueType.Integer : GridValueType.Double;
                                    // Only format id 0 with a custom format string is parsed. A
                                    // currency section on either the positive or the negative side
                                    // is checked before percentage, and either result replaces
                                    // Integer or Double, so 12 under a currency custom format
                                    // reports Currency.
                                    if (style.Number == 0 && !string.IsNullOrEmpty(style.InvariantCustom))
                                    {
                                        var format = new ExcelCellFormat(style.InvariantCustom);
                                        if (format.PositiveFormat is ExcelCellFormat.CurrencyFormat || format.NegativeFormat is ExcelCellFormat.CurrencyFormat)
                                        {
                                            valueType = GridValueType.Currency;
                                        }
                                        else if (format.PositiveFormat is ExcelCellFormat.PercentageFormat || format.NegativeFormat is ExcelCellFormat.PercentageFormat)
                                        {
                                            valueType = GridValueType.Percentage;
                                        }
                                    }
                                    break;
                            }
                            break;
                        case CellValueType.IsString:
                            valueType = GridValueType.String;
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return valueType;
            }

            /// <summary>
            /// Whole numbers come back as int, error and unknown cells as GridValueType.Unknown.
            /// </summary>
            public object GetCellValue(int row, int column)
            {
                object value = null;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsBool:
                        case CellValueType.IsDateTime:
                        case CellValueType.IsNull:
                        case CellValueType.IsString:
                            value = cell.Value;
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsUnknown:
                            value = GridValueType.Unknown;
                            break;
                        case CellValueType.IsNumeric:
                            // Example: 7.0 comes back as a boxed int 7, while 7.25 comes back as
                            // the double 7.25.
                            value = cell.DoubleValue.IsInteger() ? (object)cell.IntValue : cell.DoubleValue;
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return value;
            }

            /// <summary>
            /// Returns the raw value text without number formatting; on failure the result stays
            /// empty.
            /// </summary>
            public string GetCellValeAsString(int row, int column)
            {
                string strResults = string.Empty;
                try
                {
                    strResults = m_worksheet.Cells[row, column].StringValueWithoutFormat;
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return strResults;
            }

            /// <summary>
            /// Starts from the HTML that Aspose renders for the cell. With withHyperlinks, a web or
            /// mail link is kept as stored, a file link is made absolute against the workbook's
            /// folder when Path is known, and any other link type is dropped. A remaining link
            /// wraps the body content of that HTML in an anchor that uses the Uri's AbsoluteUri. If
            /// new Uri throws, for instance on a relative path, the exception is logged and the
            /// plain HTML is returned, because strResults has not yet been replaced.
            /// </summary>
            public string GetCellValeAsHTML(int row, int column, bool withHyperlinks)
            {
                string strResults = string.Empty;
                try
                {
                    strResults = m_worksheet.Cells[row, column].GetHtmlString(false);
                    if (withHyperlinks)
                    {
                        string strLink = GetCellHyperlinkValue(row, column);
                        if (!string.IsNullOrEmpty(strLink))
                        {
                            var linkType = ExcelUtils.GetHyperLinkType(strLink);
                            switch (linkType)
                            {
                                case HyperLinkType.Web:
                                case HyperLinkType.Mail:
                                    break;
                                case HyperLinkType.FilePath:
                                    if (!string.IsNullOrEmpty(m_path))
                                    {
                                        FileUtilities.TryMakeFullPath(System.IO.Path.GetDirectoryName(m_path), strLink, out strLink);
                                    }
                                    break;
                                default:
                                    strLink = string.Empty;
                                    break;
                            }
                        }
                        if (!string.IsNullOrEmpty(strLink))
                        {
                            string strContentBody = HtmlUtils.GetBodyContent(strResults);
                            Uri uriLink = new Uri(strLink);
                            strResults = "<a href=\"" + uriLink.AbsoluteUri + "\">" + strContentBody + "</a>";
                        }
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return strResults;
            }

            /// <summary>
            /// Matches only a hyperlink whose area is exactly this single cell; a link covering a
            /// larger range that includes the cell does not count.
            /// </summary>
            public bool HasCellHyperlinkValue(int row, int column)
            {
                var area = new CellArea() { StartRow = row, StartColumn = column, EndRow = row, EndColumn = column };

                return m_worksheet.Hyperlinks.Any(h => h.Area.Equals(area));
            }

            /// <summary>
            /// Takes the first hyperlink over exactly this cell and percent-decodes its address, so
            /// %20 becomes a space; when nothing matches, the result is an empty string.
            /// </summary>
            public string GetCellHyperlinkValue(int row, int column)
            {
                var area = new CellArea() { StartRow = row, StartColumn = column, EndRow = row, EndColumn = column };

                string address = m_worksheet.Hyperlinks.FirstOrDefault(h => h.Area.Equals(area))?.Address ?? string.Empty;

                if (!string.IsNullOrEmpty(address))
                {
                    address = Uri.UnescapeDataString(address);
                }

                return address;
            }

            /// <summary>
            /// Dates, numbers and strings use Aspose's formatted display text. Booleans become
            /// bool.TrueString or bool.FalseString, and error, null or unknown cells become empty.
            /// </summary>
            public string GetCellTextValue(int row, int column)
            {
                string strTextValue = string.Empty;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsDateTime:
                        case CellValueType.IsNumeric:
                        case CellValueType.IsString:
                            strTextValue = cell.StringValue;
                            break;
                        case CellValueType.IsBool:
                            strTextValue = cell.BoolValue ? bool.TrueString : bool.FalseString;
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsNull:
                        case CellValueType.IsUnknown:
                            strTextValue = string.Empty;
                            break;
                    }
                }
                catch(Exception e)
                {
                    Logger?.LogException(e);
                }
                return strTextValue;
            }

            /// <summary>
            /// Dates and numbers go through IntValue, booleans become 1 or 0, and error, null or
            /// unknown cells give 0.
            /// </summary>
            public int GetCellIntegerValue(int row, int column)
            {
                int intValue = 0;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsDateTime:
                        case CellValueType.IsNumeric:
                            intValue = cell.IntValue;
                            break;
                        case CellValueType.IsBool:
                            intValue = (cell.BoolValue ? 1 : 0);
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsNull:
                        case CellValueType.IsUnknown:
                            intValue = 0;
                            break;
                        case CellValueType.IsString:
                            // Text is tried as an integer first. If that fails it is parsed as a
                            // double, and the cast truncates toward zero, so under a dot-decimal
                            // culture "3.7" gives 3 and "-2.9" gives -2. Text that fails both
                            // parses gives 0.
                            if (!(m_parseCultureInfo == null ? int.TryParse(cell.StringValueWithoutFormat, out intValue) :
                                int.TryParse(cell.StringValueWithoutFormat, NumberStyles.Integer, m_parseCultureInfo, out intValue)))
                            {
                                if (m_parseCultureInfo == null ? double.TryParse(cell.StringValueWithoutFormat, out double valval) :
                                    double.TryParse(cell.StringValueWithoutFormat,
                                        (NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowTrailingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent),
                                        m_parseCultureInfo, out valval))
                                {
                                    intValue = (int)valval;
                                }
                                else
                                {
                                    intValue = 0;
                                }
                            }
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return intValue;
            }

            /// <summary>
            /// Uses the same conversions as GetCellIntegerValue but keeps fractions; dates give
            /// their Aspose DoubleValue.
            /// </summary>
            public double GetCellRealValue(int row, int column)
            {
                double dblValue = 0.0;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsDateTime:
                        case CellValueType.IsNumeric:
                            dblValue = cell.DoubleValue;
                            break;
                        case CellValueType.IsBool:
                            dblValue = (cell.BoolValue ? 1 : 0);
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsNull:
                        case CellValueType.IsUnknown:
                            dblValue = 0.0;
                            break;
                        case CellValueType.IsString:
                            // With m_parseCultureInfo set to a culture whose group separator is a
                            // comma, "1,234.5" parses to 1234.5; any unparsable text gives 0.0.
                            if (!(m_parseCultureInfo == null ? double.TryParse(cell.StringValueWithoutFormat, out dblValue) :
                                double.TryParse(cell.StringValueWithoutFormat,
                                (NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowTrailingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent),
                                m_parseCultureInfo, out dblValue)))
                            {
                                dblValue = 0.0;
                            }
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return dblValue;
            }

            /// <summary>
            /// Numbers and dates are true when non-zero, booleans pass through, and error, null or
            /// unknown cells are false.
            /// </summary>
            public bool GetCellBooleanValue(int row, int column)
            {
                bool bValue = default;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsDateTime:
                        case CellValueType.IsNumeric:
                            bValue = !(cell.DoubleValue == 0.0);
                            break;
                        case CellValueType.IsBool:
                            bValue = cell.BoolValue;
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsNull:
                        case CellValueType.IsUnknown:
                            bValue = false;
                            break;
                        case CellValueType.IsString:
                            // bool.TryParse accepts only true or false text, in any case. Other
                            // text falls back to a numeric parse where non-zero means true, so
                            // "2.5" gives true while "0" and "yes" both give false.
                            if (!(bool.TryParse(cell.StringValueWithoutFormat, out bValue)))
                            {
                                if (m_parseCultureInfo == null ? double.TryParse(cell.StringValueWithoutFormat, out double value) :
                                    double.TryParse(cell.StringValueWithoutFormat,
                                    (NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowTrailingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent),
                                    m_parseCultureInfo, out value))
                                {
                                    bValue = !(value == 0.0);
                                }
                                else
                                {
                                    bValue = false;
                                }
                            }
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return bValue;
            }

            /// <summary>
            /// Dates pass through. Numbers are read as OLE Automation date serials through
            /// DateTime.FromOADate, and its out-of-range exception is caught and logged. Booleans
            /// and error, null or unknown cells give default(DateTime).
            /// </summary>
            public DateTime GetCellDateTimeValue(int row, int column)
            {
                DateTime dtValue = default;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    switch (cell.Type)
                    {
                        case CellValueType.IsDateTime:
                            dtValue = cell.DateTimeValue;
                            break;
                        case CellValueType.IsNumeric:
                            dtValue = DateTime.FromOADate(cell.DoubleValue);
                            break;
                        case CellValueType.IsBool:
                            dtValue = default;
                            break;
                        case CellValueType.IsError:
                        case CellValueType.IsNull:
                        case CellValueType.IsUnknown:
                            dtValue = default;
                            break;
                        case CellValueType.IsString:
                            // With a culture set, text is parsed with that culture and
                            // DateTimeStyles.AssumeLocal; unparsable text gives default(DateTime).
                            if (!(m_parseCultureInfo == null ? DateTime.TryParse(cell.StringValueWithoutFormat, out dtValue) : DateTime.TryParse(cell.StringValueWithoutFormat, m_parseCultureInfo, DateTimeStyles.AssumeLocal, out dtValue)))
                            {
                                dtValue = default;
                            }
                            break;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return dtValue;
            }

            /// <summary>
            /// The value comes from GetCellRealValue. The format is the predefined one for a
            /// non-zero Number id, or else the parsed custom string. The section is picked by the
            /// value's sign, so -0.25 uses NegativeFormat and 0 uses ZeroFormat. Only a
            /// NumericFormat section sets formatDecimalPaces; otherwise it stays null.
            /// </summary>
            public double GetCellPercentageValue(int row, int column, out int? formatDecimalPaces)
            {
                double dblValue = GetCellRealValue(row, column);
                formatDecimalPaces = default;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    Style style = cell.GetStyle();
                    ExcelCellFormat cellFormat = style.Number != 0 ? new ExcelCellFormat((ExcelCellFormat.PredefinedFormats)style.Number) : new ExcelCellFormat(style.InvariantCustom);
                    ExcelCellFormat.SectionFormat sf = (dblValue > 0) ? cellFormat.PositiveFormat : ((dblValue < 0) ? cellFormat.NegativeFormat : cellFormat.ZeroFormat);
                    if (sf is ExcelCellFormat.NumericFormat nf)
                    {
                        formatDecimalPaces = nf.DecimalPlaces;
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return dblValue;
            }

            /// <summary>
            /// Picks the format section by sign, as GetCellPercentageValue does. Symbol and decimal
            /// places come from that section. Each representation comes from the positive or
            /// negative section when that section is a currency format, and otherwise from the
            /// chosen section. format stays null when the chosen section is not a currency format
            /// or an exception occurs.
            /// </summary>
            public double GetCellCurrencyValue(int row, int column, out CurrencyFormat format)
            {
                double dblValue = GetCellRealValue(row, column);
                format = null;
                try
                {
                    Cell cell = m_worksheet.Cells[row, column];
                    Style style = cell.GetStyle();
                    ExcelCellFormat cellFormat = (style.Number != 0) ? new ExcelCellFormat((ExcelCellFormat.PredefinedFormats)style.Number) : new ExcelCellFormat(style.InvariantCustom);
                    ExcelCellFormat.SectionFormat sf = (dblValue > 0) ? cellFormat.PositiveFormat : ((dblValue < 0) ? cellFormat.NegativeFormat : cellFormat.ZeroFormat);
                    if (sf is ExcelCellFormat.CurrencyFormat cf)
                    {
                        ExcelCellFormat.CurrencyFormat posFormat = cellFormat.PositiveFormat as ExcelCellFormat.CurrencyFormat;
                        ExcelCellFormat.CurrencyFormat negFormat = cellFormat.NegativeFormat as ExcelCellFormat.CurrencyFormat;
                        format = new CurrencyFormat()
                        {
                            Symbol = cf.Symbol,
                            DecimalPaces = cf.DecimalPlaces,
                            PositiveRepresentation = posFormat?.PositiveRepresentation ?? cf.PositiveRepresentation,
                            NegativeRepresentation = negFormat?.NegativeRepresentation ?? cf.NegativeRepresentation
                        };
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                }
                return dblValue;
            }

            /// <summary>
            /// Treats the style's ForegroundColor as the background and reports it as set when it
            /// differs from Color.Empty. Unlike the cell getters above, this method and the next
            /// one do not catch exceptions.
            /// </summary>
            public bool HasCellBackgroundColor(int row, int column)
            {
                SD.Color bkColor = m_worksheet.Cells[row, column].GetStyle().ForegroundColor;
                return bkColor != SD.Color.Empty;
            }

            public SD.Color GetCellBackgroundColor(int row, int column)
            {
                return m_worksheet.Cells[row, column].GetStyle().ForegroundColor;
            }
            #endregion
        }
    }
}
