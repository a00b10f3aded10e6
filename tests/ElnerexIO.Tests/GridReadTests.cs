/*
 * Builds small xlsx and csv files on disk, opens them through ReadFactory and checks what the
 * single resulting grid reports for each cell. The xlsx file is written with ClosedXML so that
 * every kind of cell (text, integer, real, date, currency, percentage) has a known value, fill,
 * link and number format. The csv file is plain text whose parse depends on the separator and
 * culture set on the reader. In both tests InitializeAsync runs before Sheets is read, and row and
 * column indexes are zero-based.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ClosedXML.Excel;
using Elnerex.IO.Grid;
using Xunit;

namespace ElnerexIO.Tests
{
    public class GridReadTests
    {
        [Fact]
        public async Task ReadsTypedCellsLinksAndColoursFromXlsx()
        {
            // Each call returns a path in a new temporary folder, so tests never share or
            // overwrite files.
            var path = TestFiles.Path("input.xlsx");
            using (var book = new XLWorkbook())
            {
                var sheet = book.Worksheets.Add("Tasks");
                sheet.Cell(1, 1).Value = "Plan";
                // Only this cell gets a fill; column 2 is left without one so that
                // HasCellBackgroundColor can be checked for both cases.
                sheet.Cell(1, 1).Style.Fill.BackgroundColor = XLColor.FromColor(Color.FromArgb(255, 200, 0));
                sheet.Cell(1, 1).SetHyperlink(new XLHyperlink(new Uri("https://example.com/plan")));
                sheet.Cell(1, 2).Value = 42;
                sheet.Cell(1, 3).Value = 2.75;
                sheet.Cell(1, 4).Value = new DateTime(2024, 3, 1);
                sheet.Cell(1, 5).Value = 1234.5;
                // The quoted symbol and the two zeros after the point are what the reader is
                // expected to report as the currency symbol and as two decimal places.
                sheet.Cell(1, 5).Style.NumberFormat.Format = "\"€\"#,##0.00";
                sheet.Cell(1, 6).Value = 0.125;
                sheet.Cell(1, 6).Style.NumberFormat.Format = "0.0%";
                book.SaveAs(path);
            }

            // GetFormat returns a nullable value; a null means the file is not recognised.
            Assert.Equal(ReadFormat.Excel, ReadFactory.GetFormat(path));
            using (var reader = ReadFactory.BuildReader(ReadFormat.Excel, path, null))
            {
                Assert.True(await reader.InitializeAsync());
                var grid = reader.Sheets.Single();
                Assert.Equal("Tasks", grid.Name);
                Assert.Equal(6, grid.ColumnsCount);
                // The type is worked out per cell. Columns 5 and 6 hold plain doubles, and only
                // their number formats make them Currency and Percentage.
                Assert.Equal(new[] { GridValueType.String, GridValueType.Integer, GridValueType.Double, GridValueType.Date, GridValueType.Currency, GridValueType.Percentage },
                    Enumerable.Range(0, 6).Select(c => grid.GetCellValueType(0, c)).ToArray());
                Assert.Equal("Plan", grid.GetCellTextValue(0, 0));
                Assert.Equal("https://example.com/plan", grid.GetCellHyperlinkValue(0, 0));
                Assert.Equal(Color.FromArgb(255, 200, 0).ToArgb(), grid.GetCellBackgroundColor(0, 0).ToArgb());
                Assert.False(grid.HasCellBackgroundColor(0, 1));
                Assert.Equal(42, grid.GetCellIntegerValue(0, 1));
                // The integer cell comes back boxed as an int, so it compares equal to the int
                // literal 42 and not to a double.
                Assert.Equal(new object[] { 42, 2.75 }, new[] { grid.GetCellValue(0, 1), grid.GetCellValue(0, 2) });
                Assert.Equal(2.75, grid.GetCellRealValue(0, 2));
                Assert.Equal(new DateTime(2024, 3, 1), grid.GetCellDateTimeValue(0, 3));
                Assert.Equal(1234.5, grid.GetCellCurrencyValue(0, 4, out var currency));
                Assert.Equal("€", currency.Symbol);
                Assert.Equal(2, currency.DecimalPaces);
                // The value is the stored fraction (0.125, not 12.5). The "0.0%" format has one
                // digit after the point, which gives decimals = 1.
                Assert.Equal(0.125, grid.GetCellPercentageValue(0, 5, out var decimals));
                Assert.Equal(1, decimals);
            }
        }

        [Fact]
        public async Task ReadsCsvWithTheReadersSeparatorAndCulture()
        {
            var path = TestFiles.Path("input.csv");
            // The first data field is quoted because it contains the separator. Under de-DE,
            // "1.234,5" reads as 1234.5, with the dot as the group mark. The last field is a
            // day.month.year date.
            File.WriteAllText(path, "Name;Amount;Rate;Due\r\n\"Alpha; beta\";1.234,5;15%;01.03.2024\r\n");

            Assert.Equal(ReadFormat.CSV, ReadFactory.GetFormat(path));
            using (var reader = ReadFactory.BuildReader(ReadFormat.CSV, path, null))
            {
                // The CSV reader also implements ICSVReadSettings. Separator and culture are set
                // before InitializeAsync so that the parse uses them.
                var settings = (ICSVReadSettings)reader;
                settings.ColumnSeparator = ';';
                settings.CultureInfo = CultureInfo.GetCultureInfo("de-DE");
                Assert.True(await reader.InitializeAsync());
                var grid = reader.Sheets.Single();
                // The header line is counted as row 0, which makes two rows in total.
                Assert.Equal(2, grid.RowsCount);
                Assert.Equal("Alpha; beta", grid.GetCellTextValue(1, 0));
                Assert.Equal(1234.5, grid.GetCellRealValue(1, 1));
                Assert.Equal(GridValueType.Percentage, grid.GetCellValueType(1, 2));
                // The "15%" text becomes the fraction 0.15. It is compared to 10 decimal places to
                // allow for floating-point rounding.
                Assert.Equal(0.15, grid.GetCellPercentageValue(1, 2, out _), 10);
                Assert.Equal(new DateTime(2024, 3, 1), grid.GetCellDateTimeValue(1, 3));
            }
        }
    }
}
