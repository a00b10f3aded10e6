/*
 * Loads comma-separated or otherwise delimited text into an Aspose workbook, so the inherited
 * reader members work on CSV and text files.
 */
using Aspose.Cells;
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace Elnerex.MmExcel.Excel
{
    internal class CSVReader : ExcelReader, Core.ICSVSettings
    {
        public static readonly string[] c_CSVExtensions = new string[] { ".csv", ".txt" };

        public char ColumnSeparator { get; set; } = ',';

        internal CSVReader(Stream dataStream) : base(dataStream)
        {
        }

        internal CSVReader(string filePath) : base(filePath)
        {
        }

        /// <summary>
        /// Each call parses the source again with TxtLoadOptions, so ColumnSeparator must be set
        /// beforehand. Text is decoded with Encoding.Default. Failures are logged and return false.
        /// </summary>
        public override Task<bool> InitializeAsync()
        {
            bool success = true;
            try
            {
                var loadOptions = new TxtLoadOptions() { Encoding = Encoding.Default, Separator = ColumnSeparator };
                if(m_dataStream != null)
                {
                    m_workbook = new Workbook(m_dataStream, loadOptions);
                }
                else
                {
                    m_workbook = new Workbook(m_filePath, loadOptions);
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
                success = false;
            }
            return Task.FromResult(success);
        }
    }
}
