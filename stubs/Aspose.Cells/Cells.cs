// Stand-in for Aspose.Cells (spreadsheet library): cells, their values, styles and sizes.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;

namespace Aspose.Cells
{
    public class RowCollection
    {
        private readonly Func<int> m_count;

        internal RowCollection(Func<int> count) { m_count = count; }

        public int Count => m_count();
    }

    public class Cells
    {
        internal const double DefaultColumnWidth = 8.43;
        internal const double DefaultRowHeight = 15.0;

        private readonly Dictionary<long, Cell> m_cells = new Dictionary<long, Cell>();
        private readonly Dictionary<int, double> m_columnWidths = new Dictionary<int, double>();
        private readonly HashSet<int> m_explicitColumns = new HashSet<int>();
        private readonly Dictionary<int, double> m_rowHeights = new Dictionary<int, double>();
        private readonly Worksheet m_sheet;

        internal Cells(Worksheet sheet)
        {
            m_sheet = sheet;
            Rows = new RowCollection(() => Math.Max(All.Select(c => c.Row + 1).DefaultIfEmpty(0).Max(), sheet.Pictures.Select(p => p.UpperLeftRow + 1).DefaultIfEmpty(0).Max()));
            Columns = new RowCollection(() => Math.Max(All.Select(c => c.Column + 1).DefaultIfEmpty(0).Max(), sheet.Pictures.Select(p => p.UpperLeftColumn + 1).DefaultIfEmpty(0).Max()));
        }

        internal Style DefaultStyle { get; private set; } = new Style();

        internal IEnumerable<Cell> All => m_cells.Values;

        public Cell this[int row, int column]
        {
            get
            {
                if (row < 0 || column < 0 || row > 1048575 || column > 16383) throw new ArgumentOutOfRangeException($"Cell [{row},{column}] is outside the sheet.");
                var key = ((long)row << 16) | (uint)column;
                if (!m_cells.TryGetValue(key, out var cell))
                {
                    cell = new Cell(row, column, DefaultStyle.Clone());
                    m_cells[key] = cell;
                }
                return cell;
            }
        }

        /// <summary>Last 0-based row holding a value; -1 when there is none.</summary>
        public int MaxDataRow => All.Where(c => c.Value != null).Select(c => c.Row).DefaultIfEmpty(-1).Max();

        public int MaxDataColumn => All.Where(c => c.Value != null).Select(c => c.Column).DefaultIfEmpty(-1).Max();

        public RowCollection Rows { get; }

        public RowCollection Columns { get; }

        /// <summary>
        /// Applies the flagged parts of the style to every cell, present and future.
        /// </summary>
        public void ApplyStyle(Style style, StyleFlag flag)
        {
            // StyleFlag here carries only horizontal alignment, vertical alignment and text wrap,
            // so the given style's fonts, borders, fills and number formats are never applied. The
            // StyleFlag of Aspose.Cells also selects those parts.
            DefaultStyle = DefaultStyle.Clone();
            DefaultStyle.ApplyFlagged(style, flag);
            foreach (var cell in All) cell.StyleRef.ApplyFlagged(style, flag);
        }

        public double GetColumnWidth(int column) => m_columnWidths.TryGetValue(column, out var w) ? w : DefaultColumnWidth;

        /// <summary>Width in inches: 7 px per character plus 5 px, at 96 px per inch.</summary>
        public double GetColumnWidthInch(int column) => (GetColumnWidth(column) * 7 + 5) / 96.0;

        public void SetColumnWidthInch(int column, double inches)
        {
            m_columnWidths[column] = Math.Max(0, (inches * 96.0 - 5) / 7);
            m_explicitColumns.Add(column);
        }

        public double GetRowHeightInch(int row) => GetRowHeight(row) / 72.0;

        internal double GetRowHeight(int row) => m_rowHeights.TryGetValue(row, out var h) ? h : DefaultRowHeight;

        internal IEnumerable<KeyValuePair<int, double>> ColumnWidths => m_columnWidths;

        internal IEnumerable<KeyValuePair<int, double>> RowHeights => m_rowHeights;

        internal bool IsColumnWidthExplicit(int column) => m_explicitColumns.Contains(column);

        internal bool IsRowHeightExplicit(int row) => false;

        internal void SetAutoColumnWidth(int column, double chars) => m_columnWidths[column] = chars;

        internal void SetAutoRowHeight(int row, double points) => m_rowHeights[row] = points;

        internal void SetColumnWidth(int column, double chars) => m_columnWidths[column] = chars;

        internal void CopyFrom(Cells source)
        {
            foreach (var cell in source.All)
            {
                var target = this[cell.Row, cell.Column];
                target.Value = cell.Value;
                target.SetStyle(cell.GetStyle());
            }
            foreach (var w in source.m_columnWidths) m_columnWidths[w.Key] = w.Value;
            foreach (var h in source.m_rowHeights) m_rowHeights[h.Key] = h.Value;
        }
    }

    public class FontSetting
    {
        internal FontSetting(int start, int length, Font font)
        {
            StartIndex = start;
            Length = length;
            Font = font;
        }

        public int StartIndex { get; }

        public int Length { get; }

        public Font Font { get; }
    }

    public class Cell
    {
        private object m_value;

        internal Cell(int row, int column, Style style)
        {
            Row = row;
            Column = column;
            StyleRef = style;
        }

        public int Row { get; }

        public int Column { get; }

        internal Style StyleRef { get; private set; }

        internal List<FontSetting> Runs { get; } = new List<FontSetting>();

        public object Value
        {
            get => m_value;
            set => m_value = value is string s && s.Length == 0 ? null : value;
        }

        public CellValueType Type
        {
            get
            {
                // No value put through this stub gives IsError, but Aspose.Cells reports IsError
                // for cells that hold error values such as #DIV/0!. Any other stored type, a
                // decimal for instance, gives IsUnknown.
                switch (m_value)
                {
                    case null: return CellValueType.IsNull;
                    case string _: return CellValueType.IsString;
                    case bool _: return CellValueType.IsBool;
                    case DateTime _: return CellValueType.IsDateTime;
                    case double _:
                    case int _:
                        return CellValueType.IsNumeric;
                    default: return CellValueType.IsUnknown;
                }
            }
        }

        public double DoubleValue
        {
            get
            {
                switch (m_value)
                {
                    case double d: return d;
                    case int i: return i;
                    case bool b: return b ? 1 : 0;
                    case DateTime dt: return dt.ToOADate();
                    case string s: return double.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, out var r) ? r : 0;
                    default: return 0;
                }
            }
        }

        public int IntValue => (int)DoubleValue;

        public bool BoolValue => m_value is bool b ? b : DoubleValue != 0;

        public DateTime DateTimeValue => m_value is DateTime dt ? dt : DateTime.FromOADate(DoubleValue);

        /// <summary>The value as displayed with the cell's number format.</summary>
        public string StringValue => NumberFormats.Format(m_value, StyleRef);

        /// <summary>The value without number format, e.g. 0.5 for a cell showing 50%.</summary>
        public string StringValueWithoutFormat
        {
            get
            {
                switch (m_value)
                {
                    case null: return string.Empty;
                    case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                    case int i: return i.ToString(CultureInfo.InvariantCulture);
                    case bool b: return b ? "TRUE" : "FALSE";
                    case DateTime dt: return dt.ToString(CultureInfo.CurrentCulture);
                    default: return m_value.ToString();
                }
            }
        }

        public void PutValue(string value) => Value = value;

        public void PutValue(int value) => Value = value;

        public void PutValue(double value) => Value = value;

        public void PutValue(bool value) => Value = value;

        public void PutValue(DateTime value) => Value = value;

        /// <summary>A copy of the cell's style; SetStyle applies a changed copy.</summary>
        public Style GetStyle() => StyleRef.Clone();

        public void SetStyle(Style style) => StyleRef = style.Clone();

        /// <summary>The font of the characters start..start+length-1 of the text.</summary>
        public FontSetting Characters(int startIndex, int length)
        {
            // Each call appends a run that holds a copy of the cell's font, and editing that font
            // changes only the run. GetHtmlString and StringValue never read Runs, unlike
            // Aspose.Cells, where the font of a character range shows in the cell's rich text.
            var setting = new FontSetting(startIndex, length, StyleRef.Font.Clone());
            Runs.Add(setting);
            return setting;
        }

        /// <summary>
        /// The displayed text as HTML, inside a font element that carries the cell's font.
        /// </summary>
        public string GetHtmlString(bool html5)
        {
            // The html5 argument is ignored, and the whole text takes the cell's own font, so
            // fonts set per range through Characters never appear. Aspose.Cells writes each
            // rich-text run with its own formatting and varies the markup with html5.
            var font = StyleRef.Font;
            var text = WebUtility.HtmlEncode(StringValue).Replace("\r\n", "<br>").Replace("\n", "<br>");
            if (font.IsBold) text = "<b>" + text + "</b>";
            if (font.IsItalic) text = "<i>" + text + "</i>";
            if (font.Underline == FontUnderlineType.Single) text = "<u>" + text + "</u>";
            if (font.IsStrikeout) text = "<s>" + text + "</s>";
            var style = new StringBuilder($"font-family:{font.Name};font-size:{font.Size}pt;");
            if (!font.Color.IsEmpty) style.Append($"color:#{font.Color.R:X2}{font.Color.G:X2}{font.Color.B:X2};");
            return $"<font style=\"{style}\">{text}</font>";
        }

        internal double TextWidthChars()
        {
            var lines = StringValue.Split('\n');
            return lines.Max(l => l.Length) * StyleRef.Font.Size / 11.0 + StyleRef.IndentLevel * 2;
        }

        internal double TextHeightPoints()
        {
            var lines = StringValue.Split('\n').Length;
            return Math.Max(Cells.DefaultRowHeight, lines * StyleRef.Font.Size * 1.36);
        }
    }

    public class Font
    {
        public string Name { get; set; } = "Calibri";

        public int Size { get; set; } = 11;

        public bool IsBold { get; set; }

        public bool IsItalic { get; set; }

        public bool IsStrikeout { get; set; }

        public FontUnderlineType Underline { get; set; }

        public Color Color { get; set; } = Color.Empty;

        internal Font Clone() => (Font)MemberwiseClone();
    }

    public class Border
    {
        public Color Color { get; set; } = Color.Empty;

        public CellBorderType LineStyle { get; set; }

        internal Border Clone() => (Border)MemberwiseClone();
    }

    public class BorderCollection
    {
        private readonly Dictionary<BorderType, Border> m_borders = new Dictionary<BorderType, Border>();

        public Border this[BorderType type] => m_borders.TryGetValue(type, out var b) ? b : (m_borders[type] = new Border());

        internal IEnumerable<KeyValuePair<BorderType, Border>> All => m_borders;

        internal BorderCollection Clone()
        {
            var copy = new BorderCollection();
            foreach (var b in m_borders) copy.m_borders[b.Key] = b.Value.Clone();
            return copy;
        }
    }

    public class StyleFlag
    {
        public bool HorizontalAlignment { get; set; }

        public bool VerticalAlignment { get; set; }

        public bool WrapText { get; set; }
    }

    public class Style
    {
        private int m_number;
        private string m_custom;

        /// <summary>Built-in number format id (0 = General or custom).</summary>
        public int Number
        {
            get => m_number;
            set { m_number = value; m_custom = null; }
        }

        /// <summary>A custom number format code; setting it clears Number.</summary>
        public string Custom
        {
            get => m_custom;
            set { m_custom = value; m_number = 0; }
        }

        public string InvariantCustom => m_custom;

        public BackgroundType Pattern { get; set; }

        public Color ForegroundColor { get; set; } = Color.Empty;

        public bool IsTextWrapped { get; set; }

        public int IndentLevel { get; set; }

        public TextAlignmentType HorizontalAlignment { get; set; } = TextAlignmentType.General;

        public TextAlignmentType VerticalAlignment { get; set; } = TextAlignmentType.Bottom;

        public Font Font { get; private set; } = new Font();

        public BorderCollection Borders { get; private set; } = new BorderCollection();

        internal Style Clone()
        {
            var copy = (Style)MemberwiseClone();
            copy.Font = Font.Clone();
            copy.Borders = Borders.Clone();
            return copy;
        }

        internal void ApplyFlagged(Style style, StyleFlag flag)
        {
            if (flag.HorizontalAlignment) HorizontalAlignment = style.HorizontalAlignment;
            if (flag.VerticalAlignment) VerticalAlignment = style.VerticalAlignment;
            if (flag.WrapText) IsTextWrapped = style.IsTextWrapped;
        }
    }

    /// <summary>
    /// Built-in number format ids and display of values with a format (ExcelNumberFormat).
    /// </summary>
    internal static class NumberFormats
    {
        private static readonly Dictionary<int, string> s_builtIn = new Dictionary<int, string>
        {
            { 1, "0" }, { 2, "0.00" }, { 3, "#,##0" }, { 4, "#,##0.00" },
            { 5, "\"$\"#,##0_);(\"$\"#,##0)" }, { 6, "\"$\"#,##0_);[Red](\"$\"#,##0)" },
            { 7, "\"$\"#,##0.00_);(\"$\"#,##0.00)" }, { 8, "\"$\"#,##0.00_);[Red](\"$\"#,##0.00)" },
            { 9, "0%" }, { 10, "0.00%" }, { 11, "0.00E+00" }, { 12, "# ?/?" }, { 13, "# ??/??" },
            { 14, "d/m/yyyy" }, { 15, "d-mmm-yy" }, { 16, "d-mmm" }, { 17, "mmm-yy" },
            { 18, "h:mm AM/PM" }, { 19, "h:mm:ss AM/PM" }, { 20, "h:mm" }, { 21, "h:mm:ss" },
            { 22, "d/m/yyyy h:mm" }, { 37, "#,##0 ;(#,##0)" }, { 38, "#,##0 ;[Red](#,##0)" },
            { 39, "#,##0.00;(#,##0.00)" }, { 40, "#,##0.00;[Red](#,##0.00)" }, { 45, "mm:ss" },
            { 46, "[h]:mm:ss" }, { 47, "mmss.0" }, { 48, "##0.0E+0" }, { 49, "@" },
        };

        internal static string FormatCode(Style style)
        {
            if (!string.IsNullOrEmpty(style.Custom)) return style.Custom;
            return s_builtIn.TryGetValue(style.Number, out var code) ? code : null;
        }

        internal static string Format(object value, Style style)
        {
            var culture = CultureInfo.CurrentCulture;
            if (value == null) return string.Empty;
            if (value is string s) return s;
            if (value is bool b) return b ? "TRUE" : "FALSE";
            var number = value is DateTime dt ? dt.ToOADate() : Convert.ToDouble(value, CultureInfo.InvariantCulture);
            switch (style.Custom == null ? style.Number : -1)
            {
                case 14: return DateTime.FromOADate(number).ToString(culture.DateTimeFormat.ShortDatePattern, culture);
                case 20: return DateTime.FromOADate(number).ToString(culture.DateTimeFormat.ShortTimePattern, culture);
                case 22: return DateTime.FromOADate(number).ToString(culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.ShortTimePattern, culture);
            }
            var code = FormatCode(style);
            if (code == null)
            {
                return value is DateTime date ? date.ToString(culture) : number.ToString("G15", culture);
            }
            var format = new ExcelNumberFormat.NumberFormat(code);
            return format.IsValid ? format.Format(value is DateTime d2 ? (object)d2 : number, culture) : number.ToString("G15", culture);
        }
    }
}
