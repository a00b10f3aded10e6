/*
 * Prints a map with the print settings stored in it. The settings are read through the serializer
 * and their paper size is updated. They then set the PrintDocument's printer and, when a size is
 * given, its paper. Quick print goes straight to printing. Otherwise the print dialog is shown
 * first, and on OK its printer, copies and collate choice are written back into the map. Any error
 * is logged and reported. The serializer and the document are disposed in every case.
 */
using System;
using System.Drawing.Printing;
using System.Windows.Forms;
using Elnerex.AddInLibrary;
using Elnerex.MmWordAddIn.AddIn;
using Elnerex.MmWordAddIn.Data;
using Elnerex.MmWordAddIn.Properties;

namespace Elnerex.MmWordAddIn.Core.Printers
{
    /// <summary>
    /// Prints a map through an executor with the print settings kept in the map: straight away
    /// (quick print), or after the print dialog, whose choice is kept in the map for the next time.
    /// </summary>
    internal class MapPrinter
    {
        internal MapPrinter(IMapReader mapReader, PrintExecutor executor)
        {
            m_mapReader = mapReader;
            m_executor = executor;
        }

        internal void PrintMap(bool isQuickPrint)
        {
            using (var serializer = new MapSettingsSerializer(m_mapReader) { Logger = m_executor.Logger })
            using (PrintDocument document = m_executor.CreateDocument(m_mapReader.Name))
            {
                try
                {
                    PrintSettings settings = serializer.DeserializePrintSettings();
                    PrintUtils.UpdatePaperSize(settings, m_executor.AddIn);
                    document.PrinterSettings = PrintUtils.CreatePrinterSettings(settings);
                    // An empty paper size leaves the document's default paper. Otherwise an
                    // unnamed paper of the stored width and height is set.
                    if (!settings.PageSetup.PaperSize.IsEmpty)
                    {
                        document.DefaultPageSettings.PaperSize = new PaperSize(string.Empty, settings.PageSetup.PaperSize.Width, settings.PageSetup.PaperSize.Height);
                    }

                    if (!isQuickPrint)
                    {
                        using (var dialog = new PrintDialog { Document = document, UseEXDialog = true })
                        {
                            // Cancelling returns before anything is stored or printed; the using
                            // blocks still dispose.
                            if (dialog.ShowDialog() != DialogResult.OK)
                                return;
                        }
                        // Only these three choices are stored for next time. Other dialog choices
                        // act on this print only, through the document.
                        settings.PrinterSettings.PrinterName = document.PrinterSettings.PrinterName;
                        settings.PrinterSettings.CopiesInfo.CopiesCount = document.PrinterSettings.Copies;
                        settings.PrinterSettings.CopiesInfo.Collate = document.PrinterSettings.Collate;
                        serializer.Serialize(settings);
                    }

                    document.Print();
                }
                catch (Exception e)
                {
                    // The logger may be null; the error is reported through Utils.HandleError
                    // either way.
                    m_executor.Logger?.LogException(e);
                    Utils.HandleError(e.Message, Resources.PrintDisplayName);
                }
            }
        }

        private readonly IMapReader m_mapReader;
        private readonly PrintExecutor m_executor;
    }
}
