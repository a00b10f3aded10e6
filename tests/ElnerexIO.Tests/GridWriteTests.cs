/*
 * Writes grids through WriterFactory and then reads the files back to check which values and
 * formats survive. The first test sends an Excel file back through ReadFactory. The second checks
 * the text ClosedXML shows for currency formats. The third compares the raw bytes of a CSV file.
 * Every writer follows the same order: Initialize, then the cell setters, then FinalizeAsync,
 * which reports whether the file was written.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Xunit;

namespace ElnerexIO.Tests
{
    public class GridWriteTests
    {
        [Fact]
        public async Task ExcelWriterOutputReadsBackWithValuesAndFormats()
        {
            var path = TestFiles.Path("output.xlsx");
            // Passing null as the logger is accepted here.
            using (var writer = WriterFactory.BuildWriter(WriteFormat.Excel, path, null))
            {
                // With the second argument true, the header titles occupy row 0 of the file and
                // data row 0 lands on row 1, as the read-back indexes below show.
                writer.Initialize("Map", true);
                Assert.True(writer.SetHeaderTitle(0, "Topic"));
                Assert.True(writer.SetCellTextValue(0, 0, "Central"));
                Assert.True(writer.SetCellBackgroundColor(0, 0, Color.FromArgb(0, 128, 255)));
                Assert.True(writer.SetCellHyperlinkValue(0, 0, "https://example.com/a"));
                // The decimals argument only sets the display format, so the full 3.14159 reads
                // back.
                Assert.True(writer.SetCellRealValue(0, 1, 3.14159, 2));
                // The percentage is passed in percent (40) and reads back as the fraction 0.4; the
                // decimal count of 0 is kept.
                Assert.True(writer.SetCellPercentageValue(0, 2, 40, 0));
                Assert.True(writer.SetCellCurrencyValue(0, 3, 99.5, new CurrencyFormat { Symbol = "€", DecimalPaces = 1 }));
                Assert.True(writer.SetCellDateValue(0, 4, new DateTime(2024, 5, 6), GridDateTimeFormat.DateOnly));
                // FinalizeAsync returns true once the file is written; the error-path test shows
                // it returning false when the path cannot be written.
                Assert.True(await writer.FinalizeAsync(CancellationToken.None));
            }

            // Value throws if the written file were not recognised, so this line also checks that
            // the output is detected as a known format.
            using (var reader = ReadFactory.BuildReader(ReadFactory.GetFormat(path).Value, path, null))
            {
                Assert.True(await reader.InitializeAsync());
                var grid = reader.Sheets.Single();
                Assert.Equal("Map", grid.Name);
                Assert.Equal("Topic", grid.GetCellTextValue(0, 0));
                Assert.Equal("Central", grid.GetCellTextValue(1, 0));
                Assert.Equal("https://example.com/a", grid.GetCellHyperlinkValue(1, 0));
                Assert.Equal(Color.FromArgb(0, 128, 255).ToArgb(), grid.GetCellBackgroundColor(1, 0).ToArgb());
                Assert.Equal(3.14159, grid.GetCellRealValue(1, 1));
                Assert.Equal(0.4, grid.GetCellPercentageValue(1, 2, out var decimals), 10);
                Assert.Equal(0, decimals);
                Assert.Equal(GridValueType.Currency, grid.GetCellValueType(1, 3));
                Assert.Equal(99.5, grid.GetCellCurrencyValue(1, 3, out var currency));
                Assert.Equal("€", currency.Symbol);
                Assert.Equal(1, currency.DecimalPaces);
                Assert.Equal(GridValueType.Date, grid.GetCellValueType(1, 4));
                Assert.Equal(new DateTime(2024, 5, 6), grid.GetCellDateTimeValue(1, 4));
            }
        }

        [Fact]
        public async Task ExcelWriterShowsWholeCurrencyAmountsWithoutADecimalPoint()
        {
            var path = TestFiles.Path("currency.xlsx");
            using (var writer = WriterFactory.BuildWriter(WriteFormat.Excel, path, null))
            {
                // Without a header row, data row 0 is row 1 of the sheet.
                writer.Initialize("Map", false);
                Assert.True(writer.SetCellCurrencyValue(0, 0, 12, new CurrencyFormat { Symbol = "$", DecimalPaces = 0 }));
                Assert.True(writer.SetCellCurrencyValue(0, 1, 12, new CurrencyFormat { Symbol = "Rs", DecimalPaces = 0 }));
                Assert.True(await writer.FinalizeAsync(CancellationToken.None));
            }

            // GetFormattedString applies the stored number format. With zero decimal places, 12
            // must show as "$12" and "Rs12", with no trailing point, and this holds for a
            // multi-letter symbol too.
            using (var workbook = new ClosedXML.Excel.XLWorkbook(path))
                Assert.Equal(new[] { "$12", "Rs12" }, workbook.Worksheet(1).Row(1).Cells(1, 2).Select(c => c.GetFormattedString()));
        }

        [Fact]
        public async Task CsvWriterQuotesEveryValueWithItsSeparatorAndBom()
        {
            var path = TestFiles.Path("output.csv");
            // The CSV date text follows the current thread culture. en-US is forced so that the
            // expected "5/6/2024 2:30 PM" is stable, and the previous culture is restored in
            // finally.
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US");
            try
            {
                using (var writer = WriterFactory.BuildWriter(WriteFormat.CSV, path, null))
                {
                    // CSV has no hyperlink support.
                    Assert.False(writer.SupportsLinks);
                    ((ICSVSettings)writer).ColumnSeparator = ';';
                    writer.Initialize("Map", true);
                    writer.SetHeaderTitle(0, "Topic");
                    writer.SetHeaderTitle(1, "Due");
                    // This text contains both a double quote and the separator, which exercises
                    // quoting and escaping.
                    writer.SetCellTextValue(0, 0, "Say \"hi\"; now");
                    writer.SetCellDateValue(0, 1, new DateTime(2024, 5, 6, 14, 30, 0), GridDateTimeFormat.DateAndTime);
                    // Row 1 is skipped on purpose, so the file gets an empty row made of a bare
                    // separator.
                    writer.SetCellTextValue(2, 0, "Last");
                    Assert.True(await writer.FinalizeAsync(CancellationToken.None));
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }

            var bytes = File.ReadAllBytes(path);
            // The file starts with the UTF-8 byte order mark.
            Assert.Equal(new byte[] { 0xEF, 0xBB, 0xBF }, bytes.Take(3).ToArray());
            // Every non-empty value is quoted and inner quotes are doubled; empty cells stay bare,
            // so a missing second column leaves a trailing ";".
            Assert.Equal("\"Topic\";\"Due\"\r\n\"Say \"\"hi\"\"; now\";\"5/6/2024 2:30 PM\"\r\n;\r\n\"Last\";\r\n",
                Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3));
        }
    }
}
