using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Aspose.Cells;

namespace Elnerex.IO.Grid.Excel
{
    internal class CSVReader : ExcelReader, ICSVReadSettings
    {
        /// <summary>
        /// Lists fewer extensions than the factory treats as CSV; .tsv is not included.
        /// </summary>
        public static readonly string[] c_CSVExtensions = { ".csv", ".txt" };

        /// <summary>
        /// The Column Separator
        /// </summary>
        public char ColumnSeparator { get; set; } = ',';

        /// <summary>
        /// This constructor will be used when user passed
        /// stream to read the file.
        /// </summary>
        internal CSVReader (Stream dataStream)
            : base (dataStream)
        {
        }

        /// <summary>
        /// This constructor will be used when user passed the
        /// path to the file for reading it.
        /// </summary>
        internal CSVReader (String filePath)
            : base (filePath)
        {
        }

        /// <summary>
        /// When left null, the culture used for parsing is Aspose's default.
        /// </summary>
        public CultureInfo CultureInfo { get; set; }

        public override async Task<bool> InitializeAsync ()
        {
            var result = true;
            try
            {
                // Options are captured when this runs, so ColumnSeparator and CultureInfo must be
                // set beforehand; Encoding.Default is the system ANSI code page.
                var options = new TxtLoadOptions
                {
                    Encoding = System.Text.Encoding.Default,
                    Separator = ColumnSeparator,
                    CultureInfo = CultureInfo
                };

                result = await Task.Run(() =>
                {
                    // A stream, when present, takes precedence over the file path.
                    if (m_dataStream != null)
                    {
                        m_workbook = new Workbook(m_dataStream, options);
                    }
                    else
                    {
                        m_workbook = new Workbook(m_filePath, options);
                    }

                    return true;
                });
            }
            catch (Exception ex)
            {
                Logger?.LogException (ex);
                result = false;
            }
            return result;
        }
    }
}
