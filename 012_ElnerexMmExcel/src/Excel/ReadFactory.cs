/*
 * Turns a file path into a workbook reader: GetFormat picks CSV when the lowercased extension is
 * in the CSV reader's extension list and Excel otherwise, and BuildReader builds the matching
 * reader with the logger attached.
 */
using Elnerex.AddInLibrary;
using Elnerex.MmExcel.Core;
using System;
using System.IO;
using Elnerex.MmExcel.Common;
using System.Linq;

namespace Elnerex.MmExcel.Excel
{
    internal static class ReadFactory
    {
        /// <summary>
        /// Build the reader based on the type.
        /// </summary>
        internal static IWorkbookReader BuildReader(ImportFormat format, string path, ILogger logger)
        {
            // Typed as ExcelReader, so the CSVReader assigned below must derive from it.
            ExcelReader _reader = null;
            try
            {
                switch (format)
                {
                    case ImportFormat.Excel:
                        _reader = new ExcelReader(path) { Logger = logger };
                        return _reader;
                    case ImportFormat.CSV:
                        _reader = new CSVReader(path) { Logger = logger };
                        return _reader;
                    // Any format other than CSV falls back to the Excel reader.
                    default:
                        _reader = new ExcelReader(path) { Logger = logger };
                        return _reader;
                }
            }
            catch(Exception ex)
            {
                // A throwing constructor leaves the reader null, so callers must handle a null
                // result.
                logger?.LogException(ex);
            }

            return _reader;
        }

        /// <summary>
        /// Gets the format from the path.
        /// </summary>
        internal static ImportFormat GetFormat(string path)
        {
            ImportFormat _format = ImportFormat.Excel;

            // GetExtension keeps the leading dot, so "Data.CSV" becomes ".csv" before the list
            // comparison.
            var _ext = Path.GetExtension(path).ToLower();
            if(CSVReader.c_CSVExtensions.Any(e => e == _ext))
            {              
                _format = ImportFormat.CSV;
            }

            return _format;
        }
    }
}
