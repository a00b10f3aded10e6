/*
 * Saves the workbook built by the inherited writer as one delimited text file, and reports that
 * images, colors, fonts, links, sheets and cell comments are not supported.
 */
using Aspose.Cells;
using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.MmExcel.Excel
{
    internal class CSVWriter : ExcelWriter, Core.ICSVSettings
    {
        public char ColumnSeparator { get; set; } = ',';

        internal CSVWriter(string filePath) : base(filePath)
        {
        }
        public override bool SupportsImages => false;
        public override bool SupportsColors => false;
        public override bool SupportsFonts => false;
        public override bool SupportsLinks => false;
        public override bool SupportsSheets => false;
        public override bool SupportsCellComment => false;

        /// <summary>
        /// Returns true without writing when no workbook exists. Every value is quoted, and the
        /// file is UTF-8 with a byte order mark. Cancellation is checked once, before saving, and
        /// is rethrown rather than turned into false. Other errors are logged and give false, and
        /// Dispose(true) runs only after a successful save.
        /// </summary>
        public override Task<bool> FinalizeAsync(CancellationToken cancellationToken)
        {
            bool success = true;
            if (m_workbook is not null)
            {
                try
                {
                    var saveOptions = new TxtSaveOptions()
                    { Separator = ColumnSeparator, QuoteType = TxtValueQuoteType.Always, Encoding = new UTF8Encoding(true), TrimLeadingBlankRowAndColumn = true, KeepSeparatorsForBlankRow = true};
                    cancellationToken.ThrowIfCancellationRequested();
                    m_workbook.Save(m_filePath, saveOptions);
                    Dispose(true);
                }
                catch (OperationCanceledException)
                {
                    throw;
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                    success = false;
                }
            }
            return Task.FromResult(success);
        }
    }
}
