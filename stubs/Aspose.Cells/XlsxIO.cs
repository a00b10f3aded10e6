// Stand-in for Aspose.Cells (spreadsheet library): reading and writing .xlsx through ClosedXML.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using ClosedXML.Excel;

namespace Aspose.Cells
{
    /// <summary>
    /// Moves workbooks between memory and .xlsx files through ClosedXML, turning 0-based row and
    /// column indexes into ClosedXML's 1-based ones. Load adds one sheet per ClosedXML worksheet
    /// and copies cells, styles, links and column widths. Save builds a new ClosedXML workbook from
    /// each sheet's cells, rich-text runs, links, comments, pictures, sizes and frozen panes, then
    /// writes it to the path.
    /// </summary>
    internal static class XlsxIO
    {
        /// <summary>
        /// Only cell values, number formats, solid fills, fonts, wrapping, indents, hyperlinks and
        /// column widths are read. Comments, pictures, row heights, frozen panes and rich-text runs
        /// in the file are dropped, while Aspose.Cells keeps them.
        /// </summary>
        internal static void Load(Workbook workbook, Stream stream)
        {
            using (var xl = new XLWorkbook(stream))
            {
                foreach (var xs in xl.Worksheets)
                {
                    var sheet = workbook.Worksheets.AddSheet(xs.Name);
                    foreach (var xc in xs.CellsUsed(XLCellsUsedOptions.Contents | XLCellsUsedOptions.NormalFormats))
                    {
                        var cell = sheet.Cells[xc.Address.RowNumber - 1, xc.Address.ColumnNumber - 1];
                        cell.Value = ReadValue(xc);
                        cell.SetStyle(ReadStyle(xc.Style));
                        if (xc.HasHyperlink)
                        {
                            var link = xc.GetHyperlink();
                            sheet.Hyperlinks.Add(cell.Row, cell.Column, 1, 1, link.IsExternal ? link.ExternalAddress.OriginalString : link.InternalAddress);
                        }
                    }
                    foreach (var column in xs.ColumnsUsed())
                    {
                        sheet.Cells.SetColumnWidth(column.ColumnNumber() - 1, column.Width);
                    }
                }
            }
        }

        private static object ReadValue(IXLCell xc)
        {
            var value = xc.Value;
            switch (value.Type)
            {
                case XLDataType.Text: return value.GetText();
                case XLDataType.Number: return value.GetNumber();
                case XLDataType.Boolean: return value.GetBoolean();
                case XLDataType.DateTime:
                    var date = value.GetDateTime();
                    return date.ToOADate() < 1 ? new DateTime(1899, 12, 31) + date.TimeOfDay : date;
                case XLDataType.TimeSpan: return new DateTime(1899, 12, 31) + value.GetTimeSpan();
                case XLDataType.Error: return value.GetError().ToString();
                default: return null;
            }
        }

        /// <summary>
        /// Borders and horizontal and vertical alignment are not read here, though WriteStyle
        /// writes them, so they are lost when an xlsx file is loaded.
        /// </summary>
        private static Style ReadStyle(IXLStyle xs)
        {
            var style = new Style();
            if (!string.IsNullOrEmpty(xs.NumberFormat.Format)) style.Custom = xs.NumberFormat.Format;
            else if (xs.NumberFormat.NumberFormatId > 0) style.Number = xs.NumberFormat.NumberFormatId;
            if (xs.Fill.PatternType == XLFillPatternValues.Solid && TryColor(xs.Fill.BackgroundColor, out var fill))
            {
                style.Pattern = BackgroundType.Solid;
                style.ForegroundColor = fill;
            }
            style.Font.Name = xs.Font.FontName;
            style.Font.Size = (int)Math.Round(xs.Font.FontSize);
            style.Font.IsBold = xs.Font.Bold;
            style.Font.IsItalic = xs.Font.Italic;
            style.Font.IsStrikeout = xs.Font.Strikethrough;
            style.Font.Underline = xs.Font.Underline == XLFontUnderlineValues.None ? FontUnderlineType.None : FontUnderlineType.Single;
            if (TryColor(xs.Font.FontColor, out var text)) style.Font.Color = text;
            style.IsTextWrapped = xs.Alignment.WrapText;
            style.IndentLevel = xs.Alignment.Indent;
            return style;
        }

        private static bool TryColor(XLColor color, out Color result)
        {
            result = Color.Empty;
            if (color == null || color.ColorType != XLColorType.Color) return false;
            result = color.Color;
            return true;
        }

        internal static void Save(Workbook workbook, string path)
        {
            using (var xl = new XLWorkbook())
            {
                foreach (var sheet in workbook.Worksheets)
                {
                    var xs = xl.Worksheets.Add(sheet.Name);
                    foreach (var cell in sheet.Cells.All)
                    {
                        var xc = xs.Cell(cell.Row + 1, cell.Column + 1);
                        WriteValue(xc, cell.Value);
                        WriteStyle(xc.Style, cell.StyleRef);
                        if (cell.Value is string && cell.Runs.Count > 0)
                        {
                            var text = (string)cell.Value;
                            foreach (var run in cell.Runs.Where(r => r.StartIndex >= 0 && r.Length > 0 && r.StartIndex < text.Length))
                            {
                                var part = xc.GetRichText().Substring(run.StartIndex, Math.Min(run.Length, text.Length - run.StartIndex));
                                part.SetFontName(run.Font.Name).SetFontSize(run.Font.Size).SetBold(run.Font.IsBold).SetItalic(run.Font.IsItalic)
                                    .SetStrikethrough(run.Font.IsStrikeout).SetUnderline(run.Font.Underline == FontUnderlineType.Single ? XLFontUnderlineValues.Single : XLFontUnderlineValues.None);
                                if (!run.Font.Color.IsEmpty) part.SetFontColor(XLColor.FromColor(run.Font.Color));
                            }
                        }
                    }
                    foreach (var link in sheet.Hyperlinks)
                    {
                        var xc = xs.Cell(link.Area.StartRow + 1, link.Area.StartColumn + 1);
                        xc.SetHyperlink(link.Address.Contains("!") ? new XLHyperlink(link.Address) : new XLHyperlink(new Uri(link.Address, UriKind.RelativeOrAbsolute)));
                    }
                    foreach (var comment in sheet.Comments.Where(c => !string.IsNullOrEmpty(c.HtmlNote)))
                    {
                        // The note is written as plain text, with its HTML formatting stripped by
                        // HtmlToText, while Aspose.Cells keeps the formatting of a comment.
                        xs.Cell(comment.Row + 1, comment.Column + 1).CreateComment().AddText(HtmlToText(comment.HtmlNote));
                    }
                    foreach (var picture in sheet.Pictures)
                    {
                        xs.AddPicture(new MemoryStream(picture.Data))
                            .MoveTo(xs.Cell(picture.UpperLeftRow + 1, picture.UpperLeftColumn + 1), Math.Max(0, (int)(picture.LeftInch * 96)), Math.Max(0, (int)(picture.TopInch * 96)))
                            .WithSize(Math.Max(1, (int)(picture.WidthInch * 96)), Math.Max(1, (int)(picture.HeightInch * 96)));
                    }
                    foreach (var width in sheet.Cells.ColumnWidths) xs.Column(width.Key + 1).Width = width.Value;
                    foreach (var height in sheet.Cells.RowHeights) xs.Row(height.Key + 1).Height = height.Value;
                    if (sheet.FrozenRows > 0) xs.SheetView.FreezeRows(sheet.FrozenRows);
                    if (sheet.FrozenColumns > 0) xs.SheetView.FreezeColumns(sheet.FrozenColumns);
                }
                xl.SaveAs(path);
            }
        }

        private static void WriteValue(IXLCell xc, object value)
        {
            switch (value)
            {
                case null: break;
                case string s: xc.Value = s; break;
                case bool b: xc.Value = b; break;
                case DateTime dt: xc.Value = dt; break;
                case int i: xc.Value = i; break;
                case double d: xc.Value = d; break;
                default: xc.Value = value.ToString(); break;
            }
        }

        private static void WriteStyle(IXLStyle xs, Style style)
        {
            if (!string.IsNullOrEmpty(style.Custom)) xs.NumberFormat.Format = EscapeLiterals(style.Custom);
            else if (style.Number > 0) xs.NumberFormat.NumberFormatId = style.Number;
            if (style.Pattern == BackgroundType.Solid && !style.ForegroundColor.IsEmpty)
            {
                xs.Fill.PatternType = XLFillPatternValues.Solid;
                xs.Fill.BackgroundColor = XLColor.FromColor(style.ForegroundColor);
            }
            xs.Font.FontName = style.Font.Name;
            xs.Font.FontSize = style.Font.Size;
            xs.Font.Bold = style.Font.IsBold;
            xs.Font.Italic = style.Font.IsItalic;
            xs.Font.Strikethrough = style.Font.IsStrikeout;
            xs.Font.Underline = style.Font.Underline == FontUnderlineType.Single ? XLFontUnderlineValues.Single : XLFontUnderlineValues.None;
            if (!style.Font.Color.IsEmpty) xs.Font.FontColor = XLColor.FromColor(style.Font.Color);
            xs.Alignment.WrapText = style.IsTextWrapped;
            xs.Alignment.Indent = style.IndentLevel;
            xs.Alignment.Horizontal = ToHorizontal(style.HorizontalAlignment);
            xs.Alignment.Vertical = ToVertical(style.VerticalAlignment);
            foreach (var border in style.Borders.All.Where(b => b.Value.LineStyle != CellBorderType.None))
            {
                var line = border.Value.LineStyle == CellBorderType.Medium ? XLBorderStyleValues.Medium : XLBorderStyleValues.Thin;
                var color = border.Value.Color.IsEmpty ? XLColor.Black : XLColor.FromColor(border.Value.Color);
                switch (border.Key)
                {
                    case BorderType.LeftBorder: xs.Border.LeftBorder = line; xs.Border.LeftBorderColor = color; break;
                    case BorderType.RightBorder: xs.Border.RightBorder = line; xs.Border.RightBorderColor = color; break;
                    case BorderType.TopBorder: xs.Border.TopBorder = line; xs.Border.TopBorderColor = color; break;
                    case BorderType.BottomBorder: xs.Border.BottomBorder = line; xs.Border.BottomBorderColor = color; break;
                }
            }
        }

        private static XLAlignmentHorizontalValues ToHorizontal(TextAlignmentType type)
        {
            switch (type)
            {
                case TextAlignmentType.Left: return XLAlignmentHorizontalValues.Left;
                case TextAlignmentType.Center: return XLAlignmentHorizontalValues.Center;
                case TextAlignmentType.Right: return XLAlignmentHorizontalValues.Right;
                case TextAlignmentType.Justify: return XLAlignmentHorizontalValues.Justify;
                default: return XLAlignmentHorizontalValues.General;
            }
        }

        private static XLAlignmentVerticalValues ToVertical(TextAlignmentType type)
        {
            switch (type)
            {
                case TextAlignmentType.Top: return XLAlignmentVerticalValues.Top;
                case TextAlignmentType.Center: return XLAlignmentVerticalValues.Center;
                case TextAlignmentType.Justify: return XLAlignmentVerticalValues.Justify;
                default: return XLAlignmentVerticalValues.Bottom;
            }
        }

        /// <summary>
        /// Stores non-ASCII literals of a number format code (e.g. a currency sign) escaped with a
        /// backslash, as spreadsheet files hold them; quoted text and [..] parts stay as they are.
        /// </summary>
        private static string EscapeLiterals(string code)
        {
            var result = new System.Text.StringBuilder();
            var quoted = false;
            var bracket = false;
            for (var i = 0; i < code.Length; i++)
            {
                var c = code[i];
                if (!quoted && !bracket && c == '\\' && i + 1 < code.Length) { result.Append(c).Append(code[++i]); continue; }
                if (c == '"' && !bracket) quoted = !quoted;
                else if (c == '[' && !quoted) bracket = true;
                else if (c == ']' && !quoted) bracket = false;
                else if (!quoted && !bracket && c > 127) result.Append('\\');
                result.Append(c);
            }
            return result.ToString();
        }

        internal static string HtmlToText(string html)
        {
            var text = Regex.Replace(html, @"<br\s*/?>|</p>|</div>|</li>", "\n", RegexOptions.IgnoreCase);
            text = Regex.Replace(text, "<[^>]+>", string.Empty);
            return WebUtility.HtmlDecode(text).Trim('\n');
        }
    }
}
