/*
 * Writes grid data to a delimited text file on top of the ExcelWriter workbook. Date cells are
 * stored as text formatted for the current culture in the first worksheet. FinalizeAsync then
 * saves the workbook once, using the configured separator and quoting every value.
 */
using System;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using Aspose.Cells;
using System.Text;

namespace Elnerex.IO.Grid.Excel
{
    internal class CSVWriter : ExcelWriter, ICSVSettings
    {
        /// <summary>
        /// The Column Separator
        /// </summary>
        public char ColumnSeparator { get; set; } = ',';

        internal CSVWriter (string filePath)
            : base (filePath)
        {
        }

        /// <summary>
        /// CSV output holds only cell text, so images, colors, fonts, links, extra sheets and
        /// comments are all reported as unavailable.
        /// </summary>
        public override bool SupportsImages => false;

        public override bool SupportsColors => false;

        public override bool SupportsFonts => false;

        public override bool SupportsLinks => false;

        public override bool SupportsSheets => false;

        public override bool SupportsCellComment => false;

        /// <summary>
        /// Sets the cell value for a date value.
        /// Note: In CSV worksheets the value output to the cell is dependent on the CurrentCulture.
        /// </summary>
        public override bool SetCellDateValue (int row, int column, DateTime value, GridDateTimeFormat format)
        {
            var result = true;
            try
            {
                // When a column header row is in use, data rows move down one so row 0 lands below
                // the header.
                int row1 = m_columnsHeader ? row + 1 : row;
                int column1 = column;

                Cell cell = m_workbook.Worksheets[0].Cells[row1, column1];

                // Building the culture with useUserOverride false uses that culture's standard
                // patterns, not any user customizations.
                var currentCulture = new CultureInfo (Thread.CurrentThread.CurrentCulture.Name, false);
                // use the current culture to pick the correct date format
                var dateTimeFormatInfo = currentCulture.DateTimeFormat;

                var shortDatePattern = dateTimeFormatInfo.ShortDatePattern;
                var shortTimePattern = dateTimeFormatInfo.ShortTimePattern;

                string outputString;

                switch (format)
                {
                    case GridDateTimeFormat.DateOnly:
                        outputString = value.ToString(shortDatePattern, currentCulture);
                        break;
                    case GridDateTimeFormat.TimeOnly:
                        outputString = value.ToString(shortTimePattern, currentCulture);
                        break;
                    case GridDateTimeFormat.DateAndTime:
                        // Joins the patterns with a space; M/d/yyyy and h:mm tt give M/d/yyyy h:mm
                        // tt.
                        outputString = value.ToString (shortDatePattern + " " + shortTimePattern, currentCulture);
                        break;
                    default:
                        // Other formats go to the base implementation with the original, unshifted
                        // row and column.
                        return base.SetCellDateValue(row, column, value, format);
                }

                cell.PutValue (outputString);
            }
            catch (Exception ex)
            {
                Logger?.LogException (ex);
                result = false;
            }
            return result;
        }


        /// <summary>
        /// Save the CSV file.
        /// </summary>
        /// <returns></returns>
        public override Task<bool> FinalizeAsync (CancellationToken cancellationToken)
        {
            var result = true;
            // With no workbook, nothing is saved and the result stays true.
            if (m_workbook != null)
            {
                try
                {
                    // Setting the UTF8 encoding with the BOM flag enabled so it mimics the expected behavior in a CSV file.
                    var txtSaveOptions = new TxtSaveOptions()
                    {
                        Separator = ColumnSeparator,
                        QuoteType = TxtValueQuoteType.Always,
                        Encoding = new UTF8Encoding(true),
                        TrimLeadingBlankRowAndColumn = true,
                        KeepSeparatorsForBlankRow = true
                    };

                    // This is checked only once, so a cancellation during the save itself does not
                    // stop it.
                    cancellationToken.ThrowIfCancellationRequested();

                    m_workbook.Save(m_filePath, txtSaveOptions);
                    // Dispose runs only after the save succeeds.
                    Dispose(true);
                }
                catch (OperationCanceledException)
                {
                    // Cancellation is rethrown instead of logged, so callers see it rather than a
                    // false result.
                    throw;
                }
                catch (Exception ex)
                {
                    Logger?.LogException (ex);
                    result = false;
                }
            }
            // The work runs synchronously, and its result is wrapped in a completed task.
            return Task.FromResult(result);
        }
    }
}
