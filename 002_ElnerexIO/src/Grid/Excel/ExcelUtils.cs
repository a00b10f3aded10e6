/*
 * Provides Excel-style helpers for the grid export: list-separator lookup, conversions between
 * zero-based indices and A1 cell or range names through Aspose's CellsHelper, validation of cell
 * and range names into status enums, hyperlink classification, and small number and date checks.
 * Range validation runs each corner through IsCellName and then ranks the two corner results with
 * ValidationErrorPriority. Hyperlink classification also relies on IsCellName. The separator
 * lookup reads two HKCU add-in keys before falling back to culture settings. The only shared state
 * is the settable AddInRegistryKey.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Aspose.Cells;
using Microsoft.Win32;
using Elnerex.IO.Utilities;
using ElnerexUtility;

namespace Elnerex.IO.Grid.Excel
{
    internal static class ExcelUtils
    {
        #region Constants

        internal const char c_comaSeparator = ',';
        internal const char c_semicolonSeparator = ';';

        private const string c_deCulture = "de";
        private const string c_frCulture = "fr";
        private const string c_ruCulture = "ru";

        private const string c_FieldSeparatorRegValue = "FieldSeparator";
        private const string c_CSVCompatibleRegKey = "Elnerex.Mm10ExcelExportAddIn.22";

        /// <summary>
        /// Group 1 is a sheet name, either unquoted or in single quotes, and group 2 is the cell
        /// after '!'. For example, "'My Sheet'!$B$2" gives group 2 "$B$2".
        /// </summary>
        private const string c_fullCellReferenceRegex = @"((?:\w[^!]*)|'(?:[^']+)')!(\$?[A-Za-z]+\$?\d+)";
        private const string c_cellReferenceRegex = @"\$?[A-Z]+\$?\d+";
        /// <summary>
        /// The row group may repeat, and only its last repetition is kept in group 2. If the name
        /// does not match at all, both groups are empty, and IsCellName reports that as
        /// InvalidColumn.
        /// </summary>
        private const string c_cellRegex = @"^(\$?[A-Z]+)(\$?\d+)*$";
        /// <summary>
        /// Matches any character other than '$', a letter or a digit. It is used with IgnoreCase,
        /// so lower-case letters do not count as invalid.
        /// </summary>
        private const string c_cellInvalidSymbolsRegex = "([^$A-Z\\d]+)";
        private const string c_cellFixedPrefix = "$";
        /// <summary>
        /// Unlike c_cellRegex, this pattern accepts no '$'. RangeIndices therefore handles plain
        /// names such as "A1:C3" only.
        /// </summary>
        private const string c_rangeRegex = @"^([A-Z]+\d+):([A-Z]+\d+)$";
        private const string c_rangeSeparator = ":";

        #endregion

        #region API

        /// <summary>
        /// Tries these sources in order and stops at the first non-empty one: the registry, the
        /// current culture's ListSeparator, and then the UI language. Any exception along the way
        /// resets the result to a comma. Only the first character of the chosen string is returned,
        /// so a longer registry value is cut to one character.
        /// </summary>
        internal static char SystemColumnSeparator()
        {
            var separator = c_comaSeparator.ToString();
            try
            {
                separator = ReadColumnSeparatorFromRegistry();
                if (string.IsNullOrEmpty(separator))
                {
                    separator = GetUserDefaultCulture()?.TextInfo?.ListSeparator ?? string.Empty;
                    if (string.IsNullOrEmpty(separator))
                    {
                        // This fallback uses the UI culture, while the ListSeparator step above
                        // uses CurrentCulture through GetUserDefaultCulture.
                        var currentCultureName = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
                        if (currentCultureName == c_deCulture || currentCultureName == c_frCulture ||
                            currentCultureName == c_ruCulture)
                        {
                            separator = c_semicolonSeparator.ToString();
                        }
                        else
                        {
                            separator = c_comaSeparator.ToString();
                        }
                    }
                }
            }
            catch (Exception)
            {
                separator = c_comaSeparator.ToString();
            }

            return separator[0];
        }

        /// <summary>
        /// Column and row indices in these wrappers are zero-based, following Aspose's CellsHelper
        /// conventions.
        /// </summary>
        internal static string ColumnName(int column)
        {
            return CellsHelper.ColumnIndexToName(column);
        }
        internal static int ColumnIndex(string columnName)
        {
            return CellsHelper.ColumnNameToIndex(columnName);
        }

        internal static string RowName(int row)
        {
            return CellsHelper.RowIndexToName(row);
        }
        internal static int RowIndex(string rowName)
        {
            return CellsHelper.RowNameToIndex(rowName);
        }

        internal static string CellName(int row, int column)
        {
            return CellsHelper.CellIndexToName(row, column);
        }
        /// <summary>
        /// Checks run in a fixed order, and the first failure sets the result. The order is: empty
        /// input, stray characters or a disallowed '$', then the column letters and the row number.
        /// The last step converts the name with CellsHelper. Any exception becomes UnknownError.
        /// For example, "$A$1" is InvalidSymbols unless allowFixedName is true.
        /// </summary>
        internal static CellNameValidation IsCellName(string cellName, bool allowFixedName = false, int? maxColumnIndex = null, int? maxRowIndex = null)
        {
            var result = CellNameValidation.Valid;
            try
            {
                if (string.IsNullOrEmpty(cellName))
                {
                    result = CellNameValidation.Empty;
                }
                if (result == CellNameValidation.Valid)
                {
                    if (Regex.IsMatch(cellName, c_cellInvalidSymbolsRegex, RegexOptions.IgnoreCase | RegexOptions.CultureInvariant) ||
                        !allowFixedName && cellName.Contains(c_cellFixedPrefix[0]))
                    {
                        result = CellNameValidation.InvalidSymbols;
                    }
                    if (result == CellNameValidation.Valid)
                    {
                        var match = Regex.Match(cellName, c_cellRegex, RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

                        var columnName = match.Groups[1].Value;
                        var rowName = match.Groups[2].Value;

                        // '$' markers are removed here so that only the letters and digits are
                        // range-checked.
                        var column = columnName.Replace(c_cellFixedPrefix, string.Empty);
                        var row = rowName.Replace(c_cellFixedPrefix, string.Empty);

                        if (string.IsNullOrEmpty(column))
                        {
                            result = CellNameValidation.InvalidColumn;
                        }
                        else if (maxColumnIndex != null && CalcColumnIndex(column, maxColumnIndex.Value) < 0)
                        {
                            result = CellNameValidation.ColumnIsOutOfRange;
                        }
                        if (result == CellNameValidation.Valid)
                        {
                            if (string.IsNullOrEmpty(row))
                            {
                                result = CellNameValidation.InvalidRow;
                            }
                            else
                            {
                                var rowIndex = -1;
                                // NumberStyles.None rejects signs and spaces. A row of 0, or a
                                // number too large for int, makes TryParse fail and gives
                                // InvalidRow. Row numbers are one-based, so "A0" is invalid.
                                if (!int.TryParse(row, NumberStyles.None, CultureInfo.InvariantCulture, out rowIndex) || rowIndex == 0)
                                {
                                    result = CellNameValidation.InvalidRow;
                                }
                                else if (maxRowIndex != null && rowIndex > maxRowIndex.Value)
                                {
                                    result = CellNameValidation.RowIsOutOfRange;
                                }
                            }
                        }
                    }
                    // As a final check, the name is converted by Aspose with '$' stripped. A
                    // negative row or column from that conversion is reported even when the checks
                    // above passed.
                    if (result == CellNameValidation.Valid)
                    {
                        var plainName = cellName.Replace(c_cellFixedPrefix, string.Empty);

                        int row = -1;
                        int column = -1;
                        CellsHelper.CellNameToIndex(plainName, out row, out column);

                        if (row < 0)
                        {
                            result = CellNameValidation.InvalidRow;
                        }
                        else if (column < 0)
                        {
                            result = CellNameValidation.InvalidColumn;
                        }
                    }

                }
            }
            catch (Exception)
            {
                result = CellNameValidation.UnknownError;
            }

            return result;
        }
        /// <summary>
        /// Returns false, with both outputs set to 0, only when CellsHelper throws. The name is not
        /// validated beforehand.
        /// </summary>
        internal static bool CellIndex(string cellName, out int row, out int column)
        {
            var success = true;
            try
            {
                CellsHelper.CellNameToIndex(cellName, out row, out column);
            }
            catch (Exception)
            {
                success = false;
                row = column = 0;
            }
            return success;
        }

        /// <summary>
        /// Joins the two corner names with ':'. For example, corners (0,0) and (2,1) give "A1:B3".
        /// </summary>
        internal static string RangeName(int ltRow, int ltColumn, int rbRow, int rbColumn)
        {
            var ltName = CellName(ltRow, ltColumn);
            var rbName = CellName(rbRow, rbColumn);

            return ltName + c_rangeSeparator + rbName;
        }
        /// <summary>
        /// A name that does not match c_rangeRegex leaves both groups empty. Those empty strings
        /// are still passed to CellsHelper, so the result depends only on whether that call throws.
        /// </summary>
        internal static bool RangeIndices(string name, out int ltRow, out int ltColumn, out int rbRow, out int rbColumn)
        {
            var success = true;
            try
            {
                var match = Regex.Match(name, c_rangeRegex, RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

                var ltName = match.Groups[1].Value;
                var rbName = match.Groups[2].Value;

                CellsHelper.CellNameToIndex(ltName, out ltRow, out ltColumn);
                CellsHelper.CellNameToIndex(rbName, out rbRow, out rbColumn);
            }
            catch (Exception)
            {
                success = false;
                ltRow = ltColumn = rbRow = rbColumn = 0;
            }
            return success;
        }
        /// <summary>
        /// Splits on ':', and exactly two parts are required. Each corner is validated with
        /// IsCellName using the same options. When both corners are valid, the top-left corner must
        /// not lie right of or below the bottom-right one. Otherwise the worse corner error, ranked
        /// by ValidationErrorPriority, is mapped to the matching RangeNameValidation value.
        /// </summary>
        internal static RangeNameValidation IsRangeNameValid(string name, bool allowFixedName = false, int? maxColumnIndex = null, int? maxRowIndex = null)
        {
            var result = RangeNameValidation.Valid;
            try
            {
                if (string.IsNullOrEmpty(name))
                {
                    result = RangeNameValidation.Empty;
                }
                if (result == RangeNameValidation.Valid)
                {
                    if (!name.Contains(c_rangeSeparator))
                    {
                        result = RangeNameValidation.InvalidSeparation;
                    }
                    if (result == RangeNameValidation.Valid)
                    {
                        string[] names = name.Split(new string[] { c_rangeSeparator }, StringSplitOptions.None);
                        // After the Contains check there are at least two parts. A name such as
                        // "A1:B2:C3" gives three and is rejected.
                        if (names.Count() > 2)
                        {
                            result = RangeNameValidation.InvalidSeparation;
                        }
                        if (result == RangeNameValidation.Valid)
                        {
                            var ltName = names.ElementAtOrDefault(0) ?? string.Empty;
                            var rbName = names.ElementAtOrDefault(1) ?? string.Empty;

                            CellNameValidation ltValidation = IsCellName(ltName, allowFixedName, maxColumnIndex, maxRowIndex);
                            CellNameValidation rbValidation = IsCellName(rbName, allowFixedName, maxColumnIndex, maxRowIndex);

                            bool isLtValid = ltValidation == CellNameValidation.Valid;
                            bool isRbValid = rbValidation == CellNameValidation.Valid;

                            if (isLtValid && isRbValid)
                            {
                                // '$' is removed before CellsHelper converts the corners, so
                                // "$A$1:$B$2" compares like "A1:B2".
                                if (allowFixedName)
                                {
                                    ltName = ltName.Replace(c_cellFixedPrefix, string.Empty);
                                    rbName = rbName.Replace(c_cellFixedPrefix, string.Empty);
                                }
                                var ltRow = 0;
                                var ltColumn = 0;
                                var rbRow = 0;
                                var rbColumn = 0;
                                CellsHelper.CellNameToIndex(ltName, out ltRow, out ltColumn);
                                CellsHelper.CellNameToIndex(rbName, out rbRow, out rbColumn);

                                // For example, "B2:A1" gives lt (1,1) and rb (0,0), so it is
                                // Unnormalized even though both cells are valid.
                                if (ltColumn > rbColumn || ltRow > rbRow)
                                {
                                    result = RangeNameValidation.Unnormalized;
                                }
                            }
                            else
                            {
                                var ltErrorPriority = ValidationErrorPriority(ltValidation);
                                var rbErrorPriority = ValidationErrorPriority(rbValidation);

                                // On a priority tie the left corner's error wins. For "A1:" the
                                // right corner is Empty (9) and the left is Valid (-1), so the
                                // result is CellEmpty. For "A0:B$1" without fixed names,
                                // InvalidSymbols (10) outranks InvalidRow (0).
                                var priorityValidation = ltErrorPriority >= rbErrorPriority ? ltValidation : rbValidation;
                                switch (priorityValidation)
                                {
                                    case CellNameValidation.Empty:
                                        result = RangeNameValidation.CellEmpty;
                                        break;
                                    case CellNameValidation.InvalidRow:
                                        result = RangeNameValidation.InvalidRow;
                                        break;
                                    case CellNameValidation.InvalidColumn:
                                        result = RangeNameValidation.InvalidColumn;
                                        break;
                                    case CellNameValidation.InvalidSymbols:
                                        result = RangeNameValidation.InvalidSymbols;
                                        break;
                                    case CellNameValidation.ColumnIsOutOfRange:
                                        result = RangeNameValidation.ColumnIsOutOfRange;
                                        break;
                                    case CellNameValidation.RowIsOutOfRange:
                                        result = RangeNameValidation.RowIsOutOfRange;
                                        break;
                                    case CellNameValidation.UnknownError:
                                        result = RangeNameValidation.UnknownError;
                                        break;
                                    default:
                                        result = RangeNameValidation.UnknownError;
                                        break;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                result = RangeNameValidation.UnknownError;
            }

            return result;
        }

        /// <summary>
        /// Tries these checks in order: absolute URI, bare cell name, sheet-qualified cell
        /// reference, e-mail address, then file path. Any exception is swallowed, and the type
        /// reached so far is returned, normally Unknown.
        /// </summary>
        internal static HyperLinkType GetHyperLinkType(string link)
        {
            var type = HyperLinkType.Unknown;
            try
            {
                if (!string.IsNullOrEmpty(link))
                {
                    Uri uri = null;
                    // For absolute URIs, UNC and file URIs become FilePath, mailto becomes Mail,
                    // and every other scheme becomes Web.
                    if (Uri.TryCreate(link, UriKind.Absolute, out uri))
                    {
                        if (uri.IsUnc || uri.IsFile)
                        {
                            type = HyperLinkType.FilePath;
                        }
                        else if (uri.Scheme == Uri.UriSchemeMailto)
                        {
                            type = HyperLinkType.Mail;
                        }
                        else
                        {
                            type = HyperLinkType.Web;
                        }
                    }
                    else if (IsCellName(link, allowFixedName: true) == CellNameValidation.Valid)
                    {
                        type = HyperLinkType.CellReference;
                    }
                    else
                    {
                        // The pattern is not anchored, so a "Sheet!A1" reference anywhere in the
                        // text matches. When it matches but the cell part fails IsCellName, the
                        // type stays Unknown, and the e-mail and path checks are not tried.
                        var match = Regex.Match(link, c_fullCellReferenceRegex);
                        if (match.Success)
                        {
                            var cellReferenceName = match.Groups[2].Value;
                            if (IsCellName(cellReferenceName, allowFixedName: true) == CellNameValidation.Valid)
                            {
                                type = HyperLinkType.CellReference;
                            }
                        }
                        else if (EmailUtilities.IsValidEmailAddress(link))
                        {
                            type = HyperLinkType.Mail;
                        }
                        else if (FileUtilities.IsValidPath(link, true))
                        {
                            type = HyperLinkType.FilePath;
                        }
                    }
                }
            }
            catch (Exception) { }

            return type;
        }

        #endregion

        /// <summary>
        /// Returns the fixed symbols plus the current culture's currency symbol. Null or empty
        /// entries are dropped and duplicates removed with the first position kept. For example, a
        /// culture whose symbol is "€" adds nothing new.
        /// </summary>
        internal static IEnumerable<string> PredefinedCurrencySymbols()
        {
            var systemCurrencySymbol = GetUserDefaultCulture()?.NumberFormat?.CurrencySymbol;
            return new[] { "$", "€", "¢", "£", "¥", systemCurrencySymbol }.Where(s => !string.IsNullOrEmpty(s)).Distinct().ToArray();
        }

        #region Internal

        private static readonly DateTime c_excelZeroDateTime = new DateTime(1899, 12, 30);
        /// <summary>
        /// IsTimeOnly treats a DateTime whose date part is this day as a time without a date.
        /// </summary>
        static readonly DateTime c_excelFirstDateTime = new DateTime(1899, 12, 31);

        /// <summary>
        /// Raises the power of ten until the scaled value equals its own rounding. For example,
        /// 1.25 gives 1.25, then 12.5, then 125, so the result is 2. Whole numbers give 0.
        /// </summary>
        internal static int CalcDecimalCount(double value)
        {
            var count = 0;
            while (value * Math.Pow(10, count) != Math.Round(value * Math.Pow(10, count)))
            {
                count++;
            }
            return count;
        }
        internal static bool IsInteger(this double value)
        {
            // The tolerance is 100 times Double.Epsilon, the smallest positive double, so only
            // values with an exact zero remainder count. For example, 3.0000001 is false, and -2.0
            // gives -0, so it is true.
            return Math.Abs(value % 1) <= Double.Epsilon * 100;
        }

        internal static bool IsDateOnly(this DateTime value)
        {
            return value.TimeOfDay == TimeSpan.Zero;
        }

        internal static bool IsTimeOnly(this DateTime value)
        {
            return value.Date == c_excelFirstDateTime;
        }

        #endregion

        #region Private

        /// <summary>
        /// Reads the letters as bijective base 26, from the last letter to the first, where A=1 and
        /// Z=26. It subtracts 1 at the end to give a zero-based index. For "AB": B adds 2, and A
        /// adds 1×26, for a total of 28, so the index is 27. If a digit would push the one-based
        /// total past maxIndex+1, the result is reset and -1 is returned. For "ZZZZ" with maxIndex
        /// 16383, the running total 702 plus 17576 exceeds 16384, so the result is -1.
        /// </summary>
        private static long CalcColumnIndex(string name, long maxIndex)
        {
            name = name.ToUpper();
            long result = 0;
            var end = maxIndex + 1;
            long xn = 1;
            for (var i = name.Length - 1; i >= 0; i--)
            {
                long digit = (name[i] - 'A' + 1) * xn;
                if (end - result >= digit)
                {
                    result += digit;
                }
                else
                {
                    result = 0;
                    break;
                }
                xn *= 26L;
            }

            return result - 1;
        }

        /// <summary>
        /// A higher number means the error matters more when reporting a range. InvalidSymbols
        /// ranks 10, Empty 9, and every other error 0, while Valid ranks -1 so any error outranks
        /// it.
        /// </summary>
        private static int ValidationErrorPriority(CellNameValidation validation)
        {
            var priority = 0;
            switch (validation)
            {
                case CellNameValidation.Valid:
                    {
                        priority = -1;
                        break;
                    }
                case CellNameValidation.InvalidSymbols:
                    {
                        priority = 10;
                        break;
                    }
                case CellNameValidation.Empty:
                    {
                        priority = 9;
                        break;
                    }
                default:
                    {
                        priority = 0;
                        break;
                    }
            }

            return priority;
        }

        private static CultureInfo GetUserDefaultCulture()
        {
            // This is the current formatting culture, which supplies the list separator and
            // currency symbol, not the UI culture.
            return Thread.CurrentThread.CurrentCulture;
        }

        /// <summary>
        /// Reads the FieldSeparator value under HKCU, first from AddInRegistryKey and then from the
        /// CSV-compatible add-in key. A missing key, a missing value or a non-string value leaves
        /// the result empty or null, and the caller treats that as "not set".
        /// </summary>
        private static string ReadColumnSeparatorFromRegistry()
        {
            string separator = string.Empty;
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(GetAddInRegistryKey()))
            {
                if (key != null)
                {
                    separator = key.GetValue(c_FieldSeparatorRegValue) as string;
                }
            }
            if (string.IsNullOrEmpty(separator))
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(GetCSVCompatibleAddInRegistryKey()))
                {
                    if (key != null)
                    {
                        separator = key.GetValue(c_FieldSeparatorRegValue) as string;
                    }
                }
            }

            return separator;
        }

        /// <summary>
        /// The add-in's own key under HKCU (the add-in that exports CSV sets it at start).
        /// </summary>
        internal static string AddInRegistryKey { get; set; } = MmRegistryUtilities.MmRegistrySoftwareLocation + @"\AddIns\Elnerex.MmExcel." + MmRegistryUtilities.AssemblyMajorVersion;

        private static string GetAddInRegistryKey()
        {
            return AddInRegistryKey;
        }

        /// <summary>
        /// Unlike the main add-in key, this path is fixed and does not depend on the assembly major
        /// version.
        /// </summary>
        private static string GetCSVCompatibleAddInRegistryKey()
        {
            return MmRegistryUtilities.MmRegistrySoftwareLocation + "\\" + "AddIns" + "\\" + c_CSVCompatibleRegKey;
        }

        #endregion
    }
}
