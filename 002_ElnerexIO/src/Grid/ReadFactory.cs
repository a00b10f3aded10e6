using Aspose.Cells;
using Elnerex.IO.Grid.Excel;
using Elnerex.IO.Log;
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Elnerex.IO.Grid
{
    [ComVisible(false)]
    public static class ReadFactory
    {
        /// <summary>
        /// Determines the appropriate read type to load the file.
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static IWorkbookReader BuildReader (ReadFormat format, string path, ILogger logger)
        {
            // Typed as ExcelReader because CSVReader derives from it, so both branches can be
            // assigned.
            ExcelReader result = null;
            try
            {
                // Formats without their own case are read as Excel.
                switch (format)
                {
                    case ReadFormat.Excel:
                        result = new ExcelReader (path) {Logger = logger};
                        break;
                    case ReadFormat.CSV:
                        result = new CSVReader (path) {Logger = logger};
                        break;
                    default:
                        result = new ExcelReader (path) {Logger = logger};
                        break;
                }
            }
            catch (Exception ex)
            {
                logger?.LogException (ex);
            }

            return result;
        }

        /// <summary>
        /// Determines the given format of an excel file path
        /// </summary>
        /// <param name="path">The file path</param>
        /// <returns></returns>
        static public ReadFormat? GetFormat (string path)
        {         
            var formatFromExtension = GetFormatFromExtension (path);

            // A CSV-like extension wins without inspecting content, so a .txt file holding Excel
            // data is still read as CSV.
            if (formatFromExtension == ReadFormat.CSV)
            {
                return ReadFormat.CSV;
            }

            ReadFormat ? result = null;
            try
            {
                // Content detection is tried for every extension except the CSV ones, including
                // unknown ones.
                var fileFormatInfo = FileFormatUtil.DetectFileFormat (path);
                if (IsExcelLoadFormat (fileFormatInfo.LoadFormat))
                {
                    result = ReadFormat.Excel;
                }
                else if (IsCSVLoadFormat (fileFormatInfo.LoadFormat))
                {
                    result = ReadFormat.CSV;
                }
            }
            catch (Exception)
            {
                // If detection throws, for example on an empty file, the extension alone decides;
                // this can be null.
                result = formatFromExtension;
            }
            return result;
        }

        /// <summary>
        /// This method is added for US7958.
        /// In this story, new types of extension are supported.
        /// When reading an excel file which doesn't contain content we should be able
        /// determine the file type based on the extension.
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        internal static ReadFormat? GetFormatFromExtension (string path)
        {
            if (string.IsNullOrEmpty (path))
            {
                return null;
            }

            ReadFormat? result = null;
            string fileExtension = Path.GetExtension (path);
            if (string.IsNullOrEmpty (fileExtension))
            {
                return  null;
            }

            // Lower-casing makes matching case-insensitive, so ".CSV" and ".csv" both map to CSV.
            fileExtension = fileExtension.ToLowerInvariant ();

            switch (fileExtension)
            {
                case (".csv"):
                case (".txt"):
                // .tsv maps to CSV, but the reader still uses the comma unless ColumnSeparator is
                // changed.
                case (".tsv"):
                    result = ReadFormat.CSV;
                    break;
                case (".xls"):
                case (".xlsx"):
                case (".xlsm"):
                case (".xlsb"):
                    result = ReadFormat.Excel;
                    break;
                default:
                    return null;
            }
            return result;
        }

        /// <summary>
        /// Determines if the format is loadable by an Excel Reader and returns the appropriate ReadType.
        /// </summary>
        /// <param name="loadFormat"></param>
        /// <returns></returns>
        internal static bool IsExcelLoadFormat (LoadFormat loadFormat)
        {
            return ((loadFormat == LoadFormat.Excel97To2003) ||
                (loadFormat == LoadFormat.Xlsx) ||
                (loadFormat == LoadFormat.SpreadsheetML) ||
                (loadFormat == LoadFormat.Xlsb));
        }

        /// <summary>
        /// Determines if an excel document is an Open Document.
        /// </summary>
        /// <param name="loadFormat"></param>
        /// <returns></returns>
        internal static bool IsOpenDocumentLoadFormat (LoadFormat loadFormat)
        {
            return ((loadFormat == LoadFormat.Ods) ||
                (loadFormat == LoadFormat.Ots) ||
                (loadFormat == LoadFormat.Fods));
        }

        /// <summary>
        /// Determines if the format is loadable by a CSV Reader and returns the appropriate ReadType. 
        /// </summary>
        /// <param name="loadFormat"></param>
        /// <returns></returns>
        internal static bool IsCSVLoadFormat (LoadFormat loadFormat)
        {
            return ((loadFormat == LoadFormat.CSV) ||
                (loadFormat == LoadFormat.TabDelimited));
        }
    }
}
