// Stand-in for Aspose.Cells (spreadsheet library): load/save options, enums, format detection,
// name helpers and the licence class, as called by Elnerex.IO.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Aspose.Cells
{
    public enum LoadFormat { Unknown, Xlsx, Excel97To2003, SpreadsheetML, Xlsb, Ods, Ots, Fods, CSV, TabDelimited, Html }

    public enum CellValueType { IsNull, IsString, IsNumeric, IsBool, IsDateTime, IsError, IsUnknown }

    public enum BackgroundType { None, Solid }

    public enum TextAlignmentType { General, Left, Center, Right, Justify, Top, Bottom }

    public enum BorderType { LeftBorder, RightBorder, TopBorder, BottomBorder }

    public enum CellBorderType { None, Thin, Medium }

    public enum FontUnderlineType { None, Single }

    public enum TxtValueQuoteType { Normal, Always }

    public enum TxtLoadStyleStrategy { BuiltIn, None }

    public enum AutoFitMergedCellsType { None, EachLine }

    public class LoadOptions
    {
        public LoadOptions() { }

        public LoadOptions(LoadFormat format) { LoadFormat = format; }

        public LoadFormat LoadFormat { get; protected set; }

        public Encoding Encoding { get; set; }
    }

    /// <summary>
    /// CSV/text loading. Separator (char)0 keeps each line in one cell. Numbers, percentages,
    /// currency and dates are converted by CultureInfo (current culture when null) unless turned off.
    /// </summary>
    public class TxtLoadOptions : LoadOptions
    {
        public TxtLoadOptions() : base(LoadFormat.CSV) { }

        public char Separator { get; set; } = ',';

        public CultureInfo CultureInfo { get; set; }

        public TxtLoadStyleStrategy LoadStyleStrategy { get; set; } = TxtLoadStyleStrategy.BuiltIn;

        public bool ConvertNumericData { get; set; } = true;

        public bool ConvertDateTimeData { get; set; } = true;
    }

    public class HtmlLoadOptions : LoadOptions
    {
        public HtmlLoadOptions(LoadFormat format) : base(format) { }
    }

    public class SaveOptions { }

    /// <summary>
    /// CSV/text saving: separator, quoting, encoding (its preamble is written), leading blank rows
    /// and columns dropped, blank rows inside kept as separators.
    /// </summary>
    public class TxtSaveOptions : SaveOptions
    {
        public char Separator { get; set; } = ',';

        public TxtValueQuoteType QuoteType { get; set; } = TxtValueQuoteType.Normal;

        public Encoding Encoding { get; set; } = new UTF8Encoding(false);

        public bool TrimLeadingBlankRowAndColumn { get; set; }

        public bool KeepSeparatorsForBlankRow { get; set; }
    }

    public class AutoFitterOptions
    {
        public AutoFitMergedCellsType AutoFitMergedCellsType { get; set; }

        public bool OnlyAuto { get; set; }
    }

    public class FileFormatInfo
    {
        public LoadFormat LoadFormat { get; internal set; }
    }

    /// <summary>
    /// Tells a file's format from its content: ZIP packages by their parts, OLE2 = xls, XML
    /// spreadsheets, HTML, else text (CSV, or tab-delimited when tabs outnumber commas). An empty
    /// file throws; binary content is Unknown.
    /// </summary>
    public static class FileFormatUtil
    {
        public static FileFormatInfo DetectFileFormat(string path)
        {
            return new FileFormatInfo { LoadFormat = Detect(File.ReadAllBytes(path)) };
        }

        internal static LoadFormat Detect(byte[] data)
        {
            if (data.Length == 0)
            {
                throw new InvalidDataException("The file is empty.");
            }
            if (data.Length >= 4 && data[0] == 0x50 && data[1] == 0x4B && data[2] == 3 && data[3] == 4)
            {
                var text = Encoding.ASCII.GetString(data);
                if (text.Contains("opendocument.spreadsheet-template")) return LoadFormat.Ots;
                if (text.Contains("opendocument.spreadsheet")) return LoadFormat.Ods;
                if (text.Contains("xl/workbook.bin")) return LoadFormat.Xlsb;
                if (text.Contains("xl/")) return LoadFormat.Xlsx;
                return LoadFormat.Unknown;
            }
            if (data.Length >= 8 && data[0] == 0xD0 && data[1] == 0xCF && data[2] == 0x11 && data[3] == 0xE0)
            {
                return LoadFormat.Excel97To2003;
            }
            var head = Encoding.UTF8.GetString(data, 0, Math.Min(data.Length, 4096));
            if (head.Contains("urn:schemas-microsoft-com:office:spreadsheet")) return LoadFormat.SpreadsheetML;
            if (head.Contains("office:document") && head.Contains("opendocument")) return LoadFormat.Fods;
            if (Regex.IsMatch(head, @"<\s*(html|body|table|p)\b", RegexOptions.IgnoreCase)) return LoadFormat.Html;
            if (data.Take(4096).Any(b => b == 0 || (b < 0x20 && b != 9 && b != 10 && b != 13)))
            {
                return LoadFormat.Unknown;
            }
            return head.Count(c => c == '\t') > head.Count(c => c == ',') ? LoadFormat.TabDelimited : LoadFormat.CSV;
        }
    }

    /// <summary>
    /// A1-style names: columns A..XFD (0-based index), rows 1-based in names and 0-based as index.
    /// </summary>
    public static class CellsHelper
    {
        public static string ColumnIndexToName(int column)
        {
            if (column < 0) throw new ArgumentOutOfRangeException(nameof(column));
            var name = string.Empty;
            for (var n = column + 1; n > 0; n = (n - 1) / 26)
            {
                name = (char)('A' + (n - 1) % 26) + name;
            }
            return name;
        }

        public static int ColumnNameToIndex(string columnName)
        {
            if (string.IsNullOrEmpty(columnName) || !columnName.All(char.IsLetter)) throw new ArgumentException("Invalid column name: " + columnName);
            var index = 0;
            foreach (var c in columnName.ToUpperInvariant())
            {
                index = index * 26 + (c - 'A' + 1);
            }
            return index - 1;
        }

        public static string RowIndexToName(int row)
        {
            if (row < 0) throw new ArgumentOutOfRangeException(nameof(row));
            return (row + 1).ToString(CultureInfo.InvariantCulture);
        }

        public static int RowNameToIndex(string rowName)
        {
            return int.Parse(rowName, NumberStyles.None, CultureInfo.InvariantCulture) - 1;
        }

        public static string CellIndexToName(int row, int column)
        {
            return ColumnIndexToName(column) + RowIndexToName(row);
        }

        public static void CellNameToIndex(string cellName, out int row, out int column)
        {
            var match = Regex.Match(cellName ?? string.Empty, @"^([A-Za-z]+)(\d+)$");
            if (!match.Success) throw new ArgumentException("Invalid cell name: " + cellName);
            column = ColumnNameToIndex(match.Groups[1].Value);
            row = RowNameToIndex(match.Groups[2].Value);
        }

        /// <summary>
        /// Drops the characters a sheet name cannot hold (\ / ? * [ ] :) and cuts it to 31.
        /// </summary>
        public static string CreateSafeSheetName(string name)
        {
            var safe = Regex.Replace(name ?? string.Empty, @"[\\/\?\*\[\]:]", string.Empty).Trim('\'');
            if (safe.Length == 0) safe = "Sheet";
            return safe.Length > 31 ? safe.Substring(0, 31) : safe;
        }
    }

    /// <summary>
    /// The library's licence: this stand-in holds no licence and refuses every one.
    /// </summary>
    public class License
    {
        public void SetLicense(Stream stream)
        {
            throw new InvalidOperationException("No licence can be set on this stand-in.");
        }
    }
}
