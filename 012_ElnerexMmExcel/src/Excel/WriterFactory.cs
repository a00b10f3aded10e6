/*
 * Builds an Excel or CSV grid writer for an export path, with the given logger attached.
 */
using System;
using Elnerex.AddInLibrary;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Common;

namespace Elnerex.MmExcel.Excel
{
    internal static class WriterFactory
    {
        internal static IGridWriter BuildWriter(ExportFormat format, string path, ILogger logger)
        {
            IGridWriter _writer = null;

            try
            {
                // Only Excel and CSV are matched; any other format leaves the writer null without
                // logging.
                switch (format)
                {
                    case ExportFormat.Excel:
                        _writer = new ExcelWriter(path) { Logger = logger };
                        break;
                    case ExportFormat.CSV:
                        _writer = new CSVWriter(path) { Logger = logger };
                        break;
                }
            }
            catch(Exception ex)
            {
                // A constructor failure is logged and swallowed, so null is returned here too.
                logger?.LogException(ex);
            }

            return _writer;
        }
    }
}
