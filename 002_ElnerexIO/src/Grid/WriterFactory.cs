/*
 * Maps a requested write format to a new writer for the given path and attaches the logger to it.
 * Only the Excel and CSV formats produce a writer.
 */
using Elnerex.IO.Grid.Excel;
using Elnerex.IO.Log;
using System;
using System.Runtime.InteropServices;

namespace Elnerex.IO.Grid
{
    [ComVisible(false)]
    public static class WriterFactory
    {
        /// <summary>
        /// Determines the appropriate writer type to save the file.
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static IGridWriter BuildWriter (WriteFormat format, string path, ILogger logger)
        {
            IGridWriter result = null;
            try
            {
                // Any other format matches no case and leaves the result null.
                switch (format)
                {
                    case WriteFormat.Excel:
                        result = new ExcelWriter (path) {Logger = logger};
                        break;
                    case WriteFormat.CSV:
                        result = new CSVWriter (path) {Logger = logger};
                        break;
                }
            }
            catch (Exception ex)
            {
                logger?.LogException (ex);
            }
            // This is null for an unhandled format or when a constructor throws; that exception is
            // logged, not rethrown, so callers must check for null.
            return result;
        }
    }
}
