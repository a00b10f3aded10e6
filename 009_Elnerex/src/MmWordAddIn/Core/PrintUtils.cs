/*
 * Static helpers for printing the active mind map from Word. They copy the add-in's print settings
 * into System.Drawing.Printing objects and fill in a missing paper size. That size defaults to A4
 * or Letter, taken from the chosen printer's own list. Both print entry points read the active map
 * and hand it to a MapPrinter: notes go through a SimplePrintExecutor wrapping a PrintCommand, and
 * the outline goes through an OutlinePrintExecutor.
 */
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmWordAddIn.Data;
using Size = System.Drawing.Size;
using Elnerex.MmWordAddIn.Core.Commands;
using Elnerex.MmWordAddIn.Core.Printers;

namespace Elnerex.MmWordAddIn.Core
{
    internal static class PrintUtils
    {
        internal static PrinterSettings CreatePrinterSettings(PrintSettings printSettings)
        {
            // Only collation, copy count and printer name are carried over; every other
            // PrinterSettings property keeps its default.
            return new PrinterSettings
            {
                Collate = printSettings.PrinterSettings.CopiesInfo.Collate,
                Copies = printSettings.PrinterSettings.CopiesInfo.CopiesCount,
                PrinterName = printSettings.PrinterSettings.PrinterName
            };
        }

        internal static PaperSize GetPaperSize(PrintSettings settings, Elnerex.AddInLibrary.IApplicationOptions options)
        {
            // With no stored size, metric measurement units pick A4 and any other units pick
            // Letter.
            if (settings.PageSetup.PaperSize.IsEmpty)
            {
                if (options.MeasurementUnits == MeasurementUnits.Metric)
                {
                    return new PaperSize {RawKind = (int) PaperKind.A4};
                }
                return new PaperSize {RawKind = (int) PaperKind.Letter};
            }
            // Setting Width and Height on a default-constructed PaperSize leaves its Kind as
            // Custom.
            return new PaperSize
                       {
                           Width = settings.PageSetup.PaperSize.Width,
                           Height = settings.PageSetup.PaperSize.Height
                       };
        }

        internal static void UpdatePaperSize(PrintSettings printSettings, WordAddIn addIn)
        {
            // A stored non-empty size is never overwritten.
            if (printSettings.PageSetup.PaperSize.IsEmpty)
            {
                // The options object is disposed as soon as the default kind has been chosen.
                using (var options = addIn.Application.ApplicationOptions)
                {
                    PaperSize paperSize = GetPaperSize(printSettings, options);
                    if (paperSize.Kind == PaperKind.Custom)
                    {
                        printSettings.PageSetup.PaperSize = new Size(paperSize.Width, paperSize.Height);
                    }
                    else
                    {
                        // Looks up the standard kind in the named printer's own paper list, so the
                        // stored dimensions come from that driver; if the printer lists no such
                        // kind, the size stays empty.
                        PrinterSettings st = new PrinterSettings();
                        st.PrinterName = printSettings.PrinterSettings.PrinterName;
                        var sizes = from PaperSize ps in st.PaperSizes
                                    where ps.Kind == paperSize.Kind
                                    select ps;
                        var size = sizes.FirstOrDefault();
                        if (size != null)
                        {
                            printSettings.PageSetup.PaperSize = new Size(size.Width, size.Height);
                        }
                    }
                }
            }
        }

        internal static void PrintNotes(WordAddIn addIn, bool isWholeMap, bool isQuickPrint)
        {
            // With no open map, ActiveMap is null and nothing is printed.
            using (var mapReader = addIn.Application.ActiveMap)
            {
                if (mapReader != null)
                {
                    var printCommand = new PrintCommand(mapReader, isWholeMap, new PrintNotesCommand());
                    using (var executor = new SimplePrintExecutor(addIn, printCommand))
                    {
                        var printer = new MapPrinter(mapReader, executor);
                        printer.PrintMap(isQuickPrint);
                    }
                }
            }
        }

        internal static double InchesToPoints(int inchesHundreds)
        {
            // Converts hundredths of an inch at 72 points per inch, so 850 (8.5 in) gives
            // 850*72/100.0 = 612.0 points. The product is computed in int before the division.
            return inchesHundreds*72/100.0;
        }

        internal static void PrintOutline(WordAddIn addIn, bool isQuickPrint)
        {
            using (var mapReader = addIn.Application.ActiveMap)
            {
                if (mapReader != null)
                {
                    // The executor is created with the add-in's logger.
                    using (var executor = new OutlinePrintExecutor(addIn, mapReader)
                    {
                        Logger = addIn.Logger
                    })
                    {
                        var printer = new MapPrinter(mapReader, executor);
                        printer.PrintMap(isQuickPrint);
                    }
                }
            }
        }
    }
}
