// Stand-in for Aspose.Cells (spreadsheet library): CSV/text reading and writing, and HTML read
// into rows (note sheets), by own code.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using HtmlAgilityPack;

namespace Aspose.Cells
{
    internal static class TextIO
    {
        internal static void LoadCsv(Worksheet sheet, byte[] data, TxtLoadOptions options)
        {
            var encoding = options.Encoding ?? Encoding.UTF8;
            string text;
            using (var reader = new StreamReader(new MemoryStream(data), encoding, true))
            {
                text = reader.ReadToEnd();
            }
            var culture = options.CultureInfo ?? CultureInfo.CurrentCulture;
            var row = 0;
            foreach (var record in ParseCsv(text, options.Separator))
            {
                for (var column = 0; column < record.Count; column++)
                {
                    if (record[column].Length > 0)
                    {
                        SetConverted(sheet.Cells[row, column], record[column], culture, options);
                    }
                }
                row++;
            }
        }

        /// <summary>
        /// Splits CSV text into records: fields in double quotes may hold separators, line breaks
        /// and doubled quotes. Separator (char)0 keeps each line whole.
        /// </summary>
        internal static IEnumerable<List<string>> ParseCsv(string text, char separator)
        {
            var record = new List<string>();
            var field = new StringBuilder();
            var quoted = false;
            for (var i = 0; i < text.Length; i++)
            {
                var c = text[i];
                if (quoted)
                {
                    if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { field.Append('"'); i++; }
                    else if (c == '"') quoted = false;
                    else field.Append(c);
                }
                else if (c == '"' && field.Length == 0 && separator != '\0') quoted = true;
                else if (c == separator && separator != '\0') { record.Add(field.ToString()); field.Clear(); }
                else if (c == '\r' || c == '\n')
                {
                    if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                    record.Add(field.ToString());
                    field.Clear();
                    yield return record;
                    record = new List<string>();
                }
                else field.Append(c);
            }
            if (field.Length > 0 || record.Count > 0)
            {
                record.Add(field.ToString());
                yield return record;
            }
        }

        /// <summary>
        /// Text that reads as a percentage, currency amount, number or date in the culture becomes
        /// that value with a matching number format; anything else stays text.
        /// </summary>
        private static void SetConverted(Cell cell, string text, CultureInfo culture, TxtLoadOptions options)
        {
            var style = cell.GetStyle();
            var trimmed = text.Trim();
            var numberStyles = NumberStyles.Number | NumberStyles.AllowExponent;
            var symbol = culture.NumberFormat.CurrencySymbol;
            if (options.ConvertNumericData)
            {
                if (trimmed.EndsWith("%") && double.TryParse(trimmed.TrimEnd('%'), numberStyles, culture, out var percent))
                {
                    cell.PutValue(percent / 100);
                    var decimals = Decimals(trimmed.TrimEnd('%'), culture);
                    if (decimals == 0) style.Number = 9; else style.Custom = "0." + new string('0', decimals) + "%";
                    cell.SetStyle(style);
                    return;
                }
                if (trimmed.Contains(symbol) && double.TryParse(trimmed, NumberStyles.Currency, culture, out var amount))
                {
                    cell.PutValue(amount);
                    var decimals = Decimals(trimmed.Replace(symbol, string.Empty).Trim(), culture);
                    var number = "#,##0" + (decimals > 0 ? "." + new string('0', decimals) : string.Empty);
                    style.Custom = trimmed.StartsWith(symbol) ? $"\"{symbol}\"{number}" : $"{number}\"{symbol}\"";
                    cell.SetStyle(style);
                    return;
                }
                if (IsWellGrouped(trimmed, culture) && double.TryParse(trimmed, numberStyles, culture, out var value))
                {
                    cell.PutValue(value);
                    return;
                }
            }
            if (options.ConvertDateTimeData && trimmed.Any(char.IsDigit) && DateTime.TryParse(trimmed, culture, DateTimeStyles.AllowWhiteSpaces, out var date))
            {
                cell.PutValue(date);
                style.Number = date.TimeOfDay == TimeSpan.Zero ? 14 : 22;
                cell.SetStyle(style);
                return;
            }
            cell.PutValue(text);
        }

        /// <summary>
        /// Group separators, when present, must split the integer part into groups of three, so
        /// "1.234,5" (de) is a number and "01.03.2024" is not.
        /// </summary>
        private static bool IsWellGrouped(string number, CultureInfo culture)
        {
            var integer = number.Split(new[] { culture.NumberFormat.NumberDecimalSeparator }, StringSplitOptions.None)[0].TrimStart('+', '-', ' ');
            var groups = integer.Split(new[] { culture.NumberFormat.NumberGroupSeparator }, StringSplitOptions.None);
            return groups.Length == 1 || (groups[0].Length >= 1 && groups[0].Length <= 3 && groups.Skip(1).All(g => g.Length == 3));
        }

        private static int Decimals(string number, CultureInfo culture)
        {
            var index = number.LastIndexOf(culture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal);
            return index < 0 ? 0 : number.Substring(index + 1).TakeWhile(char.IsDigit).Count();
        }

        /// <summary>
        /// Writes the first sheet's displayed values as CSV with the options' separator, quoting
        /// and encoding (with its preamble).
        /// </summary>
        internal static void SaveCsv(Worksheet sheet, string path, TxtSaveOptions options)
        {
            var cells = sheet.Cells.All.Where(c => c.Value != null).ToList();
            var firstRow = options.TrimLeadingBlankRowAndColumn ? cells.Select(c => c.Row).DefaultIfEmpty(0).Min() : 0;
            var firstColumn = options.TrimLeadingBlankRowAndColumn ? cells.Select(c => c.Column).DefaultIfEmpty(0).Min() : 0;
            var lastRow = sheet.Cells.MaxDataRow;
            var lastColumn = sheet.Cells.MaxDataColumn;
            var byPosition = cells.ToDictionary(c => (c.Row, c.Column));
            using (var writer = new StreamWriter(path, false, options.Encoding ?? new UTF8Encoding(false)))
            {
                for (var row = firstRow; row <= lastRow; row++)
                {
                    var fields = new List<string>();
                    for (var column = firstColumn; column <= lastColumn; column++)
                    {
                        fields.Add(byPosition.TryGetValue((row, column), out var cell) ? Quote(cell.StringValue, options) : string.Empty);
                    }
                    var blank = fields.All(f => f.Length == 0);
                    writer.Write(blank && !options.KeepSeparatorsForBlankRow ? string.Empty : string.Join(options.Separator.ToString(), fields));
                    writer.Write("\r\n");
                }
            }
        }

        private static string Quote(string value, TxtSaveOptions options)
        {
            var needsQuotes = options.QuoteType == TxtValueQuoteType.Always || value.IndexOfAny(new[] { options.Separator, '"', '\r', '\n' }) >= 0;
            return needsQuotes ? "\"" + value.Replace("\"", "\"\"") + "\"" : value;
        }

        /// <summary>
        /// HTML into rows: each table row is a row of cells, each other block (paragraph, list
        /// item, heading, line break) a row of one cell.
        /// </summary>
        internal static void LoadHtml(Worksheet sheet, byte[] data, Encoding encoding)
        {
            // Only text is taken: styles, colspan and rowspan are dropped, and each td or th
            // simply takes the next column. Aspose.Cells keeps cell formatting and merges spanned
            // table cells.
            var document = new HtmlDocument();
            document.LoadHtml((encoding ?? Encoding.UTF8).GetString(data));
            var rows = new List<List<string>> { new List<string> { string.Empty } };
            Collect(document.DocumentNode, rows);
            var r = 0;
            foreach (var row in rows.Where(x => x.Any(c => c.Trim().Length > 0)))
            {
                for (var c = 0; c < row.Count; c++)
                {
                    if (row[c].Trim().Length > 0) sheet.Cells[r, c].PutValue(row[c].Trim());
                }
                r++;
            }
        }

        private static void Collect(HtmlNode node, List<List<string>> rows)
        {
            foreach (var child in node.ChildNodes)
            {
                var name = child.Name.ToLowerInvariant();
                if (child.NodeType == HtmlNodeType.Text)
                {
                    var row = rows[rows.Count - 1];
                    if (row.Count == 0) row.Add(string.Empty);
                    row[row.Count - 1] += HtmlEntity.DeEntitize(child.InnerText).Replace('\n', ' ').Replace("\r", string.Empty);
                    continue;
                }
                if (name == "script" || name == "style" || name == "head") continue;
                if (name == "br") { rows.Add(new List<string> { string.Empty }); continue; }
                var block = name == "p" || name == "div" || name == "li" || name == "tr" || name.Length == 2 && name[0] == 'h' && char.IsDigit(name[1]);
                if (block) rows.Add(name == "tr" ? new List<string>() : new List<string> { string.Empty });
                if (name == "td" || name == "th") rows[rows.Count - 1].Add(string.Empty);
                Collect(child, rows);
                if (block) rows.Add(new List<string> { string.Empty });
            }
        }
    }
}
