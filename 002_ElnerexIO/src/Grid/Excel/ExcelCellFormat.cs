/*
 * Reads a spreadsheet number-format code into one description per section, and writes currency
 * codes back in the same notation. GetSectionsFormats cuts a code at each ';' that is not quoted
 * or escaped. Build then assigns the pieces to the positive, negative, zero and text slots
 * according to how many there are. ParseZones splits each piece into literal zones: quotes,
 * bracket scopes, escaped symbols, repeated symbols and space symbols. It also adds one Value zone
 * spanning the digit and date symbols left outside those zones, and BuildSection, the Find helpers
 * and the Calc helpers all read type, prefix, suffix, decimal places and currency placement from
 * that zone list. The static Build...Format methods and the presets produce code text, and the map
 * of sections is set only by the constructors.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.IO.Grid.Excel
{
    /// <summary>
    /// Holds one SectionFormat per SectionType; when a code has fewer than four sections, several
    /// keys share the same object rather than copies.
    /// </summary>
    internal class ExcelCellFormat
    {
        #region Private Constants

        // symbols that can participate in a data value format
        static readonly char[] c_dateSymbols = { 'h', 'm', 's', 'd', 'y', 'H', 'M', 'S', 'D', 'Y' };
        // symbols that can participate in a number value format
        static readonly char[] c_digitSymbols = { '0', '?', '#', ',', '.' };

        #endregion

        #region Internal Classes

        /// <summary>
        /// Base shape that keeps only the raw section text; BuildSection returns it bare when the
        /// section has no Value zone, as for "@", "General" or an empty section.
        /// </summary>
        internal class SectionFormat
        {
            internal string Format { get; set; } = "";
        }

        /// <summary>
        /// Chosen by BuildSection when a currency symbol is found; BuildSection sets every field,
        /// so the library defaults only show for instances built without an initializer.
        /// </summary>
        internal class CurrencyFormat : SectionFormat
        {
            /// <summary>
            /// For this and the numeric and date types, Prefix is the text before the Value zone,
            /// Value its text and Suffix the rest, so Prefix + Value + Suffix equals Format.
            /// </summary>
            internal string Prefix { get; set; } = "";
            internal string Suffix { get; set; } = "";
            internal string Value { get; set; } = "";
            internal string Symbol { get; set; } = Elnerex.AddInLibrary.Data.CurrencyFormat.DefaultCurrencySymbol;
            internal int DecimalPlaces { get; set; } = Elnerex.AddInLibrary.Data.CurrencyFormat.DefaultDecimalPlaces;
            internal Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation PositiveRepresentation { get; set; } = Elnerex.AddInLibrary.Data.CurrencyFormat.DefaultPositiveRepresentation;
            internal Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation NegativeRepresentation { get; set; } = Elnerex.AddInLibrary.Data.CurrencyFormat.DefaultNegativeRepresentation;
        }

        internal class NumericFormat : SectionFormat
        {
            internal string Prefix { get; set; } = "";
            internal string Suffix { get; set; } = "";
            internal string Value { get; set; } = "";
            internal int DecimalPlaces { get; set; } = 0;
        }
        /// <summary>
        /// Adds no members; the type alone records that the section had a '%' outside literal
        /// zones, and a type test for NumericFormat also matches it.
        /// </summary>
        internal class PercentageFormat : NumericFormat
        {
        }

        /// <summary>
        /// Has no DecimalPlaces, because BuildSection picks this type before any decimal count is
        /// computed.
        /// </summary>
        internal class DateAndTimeFormat : SectionFormat
        {
            internal string Prefix { get; set; } = "";
            internal string Suffix { get; set; } = "";
            internal string Value { get; set; } = "";
        }

        #endregion

        #region Private Enums And Internal Structs

        /// <summary>
        /// Values follow the built-in number format ids of the spreadsheet file format; ids that
        /// appear only in comments are not members, and only some members have a code in
        /// GetPredefinedFormatText.
        /// </summary>
        internal enum PredefinedFormats
        {
            General = 0,    // General
            Numeric = 1,    // 0 (no decimals)
            Numeric2Decimals = 2,   // 0.00 (two decimals)
            // 3 - #,##0 (no decimals, with thousands separator)
            // 4 - #,##0.00 (two decimals, with thousands separator)
            Currency = 5,   // $#,##0;$-#,##0 (no decimals, with thousands separator)
            CurrencyRed = 6,   // $#,##0;[Red]$-#,##0 (no decimals, with thousands separator, with red negatives)
            Currency2Decimals = 7,   // $#,##0.00;$-#,##0.00 (two decimals, with thousands separator)
            CurrencyRed2Decimals = 8,    // $#,##0.00;[Red]$-#,##0.00 (two decimals, with thousands separator and red negatives)
            Percentage = 9,  // 0% (no decimals)
            Percentage2Decimals = 10,    // 0.00% (two decimals)
            // 11 - 0.00E+00 (scientific)
            // 12 - # ?/? (fractions as fractions)
            // 13 - # ??/?? (fractions as fractions)
            DateOnly = 14, // mm-dd-yy
            // 15 - d-mmm-yy
            // 16 - d-mmm
            // 17 - mmm-yy
            // 18 - h:mm AM/PM (hours and minutes)
            // 19 - h:mm:ss AM/PM (hours, minutes and seconds)
            TimeOnly = 20,    // h:mm
            TimeWithSecondsOnly = 21,    // h:mm:ss
            DateAndTime = 22,   // m/d/yy h:mm
            // 37 - #,##0 ;(#,##0)
            // 38 - #,##0 ;[Red](#,##0)
            // 39 - #,##0,2 ;(#,##0.00)
            // 40 - #,##0,2 ;[Red](#,##0.00)
            // 41 - _(* #,##0_);_(* \(#,##0\);_(* "-"_);_(_@_)
            // 42 - _($* #,##0_);_($* \(#,##0\);_($* "-"_);_(_@_)
            // 43 - _(* #,##0,2_);_(* \(#,##0,2\);_(* "-"??_);_(_@_)
            // 44 - _($* #,##0,2_);_($* \(#,##0,2\);_($* "-"??_);_(_@_)
            // 45 - mm:ss
            // 46 - [h]:mm:ss
            // 47 - mm:ss.0
            // 48 - ##0.0E+0
            Text = 49,  // @ 
        }
        /// <summary>
        /// Order matches the position of sections in a ';'-separated code: positive, negative,
        /// zero, text.
        /// </summary>
        internal enum SectionType
        {
            Positive = 0,
            Negative = 1,
            Zero = 2,
            Text = 3,
        }

        /// <summary>
        /// Quotation and Scope zones include their delimiters, the three symbol kinds cover the
        /// marker and the single character after it, and Value is the computed span of digit and
        /// date symbols.
        /// </summary>
        internal enum ZoneType
        {
            Value = 0,
            Quotation = 1,
            Scope = 2,
            EscapedSymbol = 3,
            RepeatedSymbol = 4,
            SpaceSymbol = 5,
        }

        /// <summary>
        /// A typed span of a section string; Range starts as Invalid until ParseZones sets it.
        /// </summary>
        private class Zone
        {
            internal ZoneType Type { get; set; }
            internal Range Range { get; set; } = Range.Invalid;
        }

        /// <summary>
        /// Inclusive span of character indexes: StartPos and EndPos both belong to it, so (2,4) has
        /// Length 3.
        /// </summary>
        private struct Range
        {
            internal Range(int startPos, int endPos)
            {
                StartPos = startPos;
                EndPos = endPos;
            }

            internal int StartPos { get; set; }
            internal int EndPos { get; set; }
            internal int Length { get { return EndPos - StartPos + 1; } }

            /// <summary>
            /// The Find helpers report no match with an invalid range; (-1,-1) fails, and so does
            /// any range ending before it starts, such as (2,1).
            /// </summary>
            internal bool IsValid { get { return StartPos >= 0 && EndPos >= StartPos; } }

            internal static Range Empty { get { return new Range(0, 0); } }
            internal static Range Invalid { get { return new Range(-1, -1); } }

            /// <summary>
            /// Smallest span covering both, gap included: (0,3) and (6,7) give (0,7).
            /// </summary>
            internal static Range Union(Range r1, Range r2)
            {
                return new Range(Math.Min(r1.StartPos, r2.StartPos), Math.Max(r1.EndPos, r2.EndPos));
            }

            internal bool InRange(int pos)
            {
                return pos >= StartPos && EndPos >= pos;
            }
        }

        #endregion

        #region Private Fields And Types

        /// <summary>
        /// Keyed by SectionType; after Build it holds all four keys, or none when no section could
        /// be cut.
        /// </summary>
        private IDictionary<SectionType, SectionFormat> m_formats = new Dictionary<SectionType, SectionFormat>();

        /// <summary>
        /// Intermediate result of CalcCurrencyRepresentation, later mapped to the library's
        /// positive and negative enums.
        /// </summary>
        private struct CurrencySymbolRepresentation
        {
            internal bool BeforeValue { get; set; }
            internal bool UseSpace { get; set; }
        }

        #endregion

        #region Constructors And Initializer

        /// <summary>
        /// Any code string is accepted; sections after the fourth are ignored by Build.
        /// </summary>
        internal ExcelCellFormat(string customFormat)
        {
            m_formats = Build(customFormat);
        }

        /// <summary>
        /// Goes through the same parser as a custom code, starting from the fixed text for the
        /// member.
        /// </summary>
        internal ExcelCellFormat(PredefinedFormats predefinedFormat)
        {
            m_formats = Build(GetPredefinedFormatText(predefinedFormat));
        }

        #endregion

        #region Properties

        internal SectionFormat PositiveFormat
        {
            get
            {
                // With one section all four properties return the same object; with two,
                // ZeroFormat and TextFormat return the positive section's object.
                return m_formats.GetValueOrDefault(SectionType.Positive);
            }
        }
        internal SectionFormat NegativeFormat
        {
            get
            {
                return m_formats.GetValueOrDefault(SectionType.Negative);
            }
        }
        internal SectionFormat ZeroFormat
        {
            get
            {
                return m_formats.GetValueOrDefault(SectionType.Zero);
            }
        }
        internal SectionFormat TextFormat
        {
            get
            {
                // With three sections the text slot reuses the zero section rather than the
                // positive one.
                return m_formats.GetValueOrDefault(SectionType.Text);
            }
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Exactly decimalPlaces zeros follow the point: 3 gives "0.000", while zero or a negative
        /// count gives "0".
        /// </summary>
        internal static string BuildCustomRealFormat(int decimalPlaces)
        {
            return decimalPlaces > 0
                ? $"0.{new string('0', decimalPlaces)}"
                : "0";
        }

        /// <summary>
        /// Same shape with a trailing '%': 2 gives "0.00%", which BuildSection reads back as a
        /// PercentageFormat with DecimalPlaces 2.
        /// </summary>
        internal static string BuildCustomPercentageFormat(int decimalPlaces)
        {
            return decimalPlaces > 0
                ? $"0.{new string('0', decimalPlaces)}%"
                : "0%";
        }

        /// <summary>
        /// Builds a two-section code, so zero values reuse the positive section when read back.
        /// DecimalPaces must not be negative, or new string throws. With "$", 2 places,
        /// SymbolBeforeValueWithSpace and MinusBeforeSymbolBeforeValue, the result is
        /// "$"\ 0.00;-"$"0.00: the symbol is quoted, so letters in it are not read as codes.
        /// </summary>
        internal static string BuildCustomCurrencyFormat(Elnerex.AddInLibrary.Data.CurrencyFormat format)
        {
            string value = format.DecimalPaces == 0 ? "0" : "0." + new string('0', format.DecimalPaces);
            string symbol = "\"" + format.Symbol + "\"";
            // Value and quoted symbol are shared by both sections, so the two differ only in minus
            // signs, brackets, spacing and which side the symbol is on.
            var positiveFormat = BuildCurrencyPositiveSectionFormat(format.PositiveRepresentation, symbol, value);
            var negativeFormat = BuildCurrencyNegativeSectionFormat(format.NegativeRepresentation, symbol, value);
            // Reading such a code back finds the quoted symbol only through
            // FindPredefinedCurrencySymbol, because the bare '$' search and the scope search skip
            // quoted text.
            return positiveFormat + ";" + negativeFormat;
        }

        #endregion

        #region Private Methods

        private static IDictionary<SectionType, SectionFormat> Build(string customFormat)
        {
            var filters = new Dictionary<SectionType, SectionFormat>();
            var formats = GetSectionsFormats(customFormat);
            switch (formats.Count())
            {
                // One section: the same object goes into every slot.
                case 1:
                    {
                        var format = BuildSection(formats.ElementAt(0));
                        filters.Add(SectionType.Positive, format);
                        filters.Add(SectionType.Negative, format);
                        filters.Add(SectionType.Zero, format);
                        filters.Add(SectionType.Text, format);
                    }
                    break;
                case 2:
                    {
                        var formatPos = BuildSection(formats.ElementAt(0));
                        var formatNeg = BuildSection(formats.ElementAt(1));
                        filters.Add(SectionType.Positive, formatPos);
                        filters.Add(SectionType.Negative, formatNeg);
                        filters.Add(SectionType.Zero, formatPos);
                        filters.Add(SectionType.Text, formatPos);
                    }
                    break;
                case 3:
                    {
                        var formatPos = BuildSection(formats.ElementAt(0));
                        var formatNeg = BuildSection(formats.ElementAt(1));
                        var formatZero = BuildSection(formats.ElementAt(2));
                        filters.Add(SectionType.Positive, formatPos);
                        filters.Add(SectionType.Negative, formatNeg);
                        filters.Add(SectionType.Zero, formatZero);
                        filters.Add(SectionType.Text, formatZero);
                    }
                    break;
                // Reached only when cutting threw before the first section was added, as with a
                // null code whose Skip call throws; the map stays empty.
                case 0:
                    break;
                // Four or more sections: the first four fill the slots and any later ones are
                // dropped.
                default:
                    {
                        var formatPos = BuildSection(formats.ElementAt(0));
                        var formatNeg = BuildSection(formats.ElementAt(1));
                        var formatZero = BuildSection(formats.ElementAt(2));
                        var formatText = BuildSection(formats.ElementAt(3));
                        filters.Add(SectionType.Positive, formatPos);
                        filters.Add(SectionType.Negative, formatNeg);
                        filters.Add(SectionType.Zero, formatZero);
                        filters.Add(SectionType.Text, formatText);
                    }
                    break;
            }
            return filters;
        }

        // build the format description of the section cut from the customFormat
        private static SectionFormat BuildSection(string sectionFormat)
        {
            SectionFormat format = null;
            var zones = ParseZones(sectionFormat);
            // ParseZones adds at most one Value zone, so this either finds it or shows that no
            // digit or date symbol lies outside literal zones.
            var valueZone = zones.FirstOrDefault(z => z.Type == ZoneType.Value);
            if (valueZone != null)
            {
                // Test order decides the type: a Value zone that starts with a date letter makes a
                // date even if '%' or '$' appear, and a free '%' wins over any currency symbol.
                if (IsDateValue(sectionFormat, valueZone))
                {
                    format = new DateAndTimeFormat
                    {
                        Format = sectionFormat,
                        Value = GetValueFormat(sectionFormat, valueZone),
                        Prefix = GetPrefixFormat(sectionFormat, valueZone),
                        Suffix = GetSuffixFormat(sectionFormat, valueZone),
                    };
                }
                else if (FindPercentageSymbol(sectionFormat, zones) >= 0)
                {
                    var decimalPlaces = CalcDecimalPlaces(sectionFormat, zones);
                    format = new PercentageFormat
                    {
                        Format = sectionFormat,
                        Value = GetValueFormat(sectionFormat, valueZone),
                        Prefix = GetPrefixFormat(sectionFormat, valueZone),
                        Suffix = GetSuffixFormat(sectionFormat, valueZone),
                        DecimalPlaces = decimalPlaces,
                    };
                }
                else
                {
                    // For "[Red]$-#,##0" the scope (0,4) keeps the 'd' of Red out of the Value
                    // zone, '$' is found at 5 outside any zone, and the value "#,##0" spans 7 to
                    // 11, so Prefix is "[Red]$-".
                    var currencySymbolRange = FindCurrencySymbol(sectionFormat, zones);
                    if (currencySymbolRange.IsValid)
                    {
                        // Symbol is the matched text alone, without quotes, brackets or the escape
                        // backslash.
                        var symbol = sectionFormat.Substring(currencySymbolRange.StartPos, currencySymbolRange.Length);
                        var decimalPlaces = CalcDecimalPlaces(sectionFormat, zones);
                        var positiveRepresentation = CalcPositiveCurrencyRepresentation(sectionFormat, zones, currencySymbolRange);
                        var negativeRepresentation = CalcNegativeCurrencyRepresentation(sectionFormat, zones, currencySymbolRange);
                        format = new CurrencyFormat
                        {
                            Format = sectionFormat,
                            Value = GetValueFormat(sectionFormat, valueZone),
                            Prefix = GetPrefixFormat(sectionFormat, valueZone),
                            Suffix = GetSuffixFormat(sectionFormat, valueZone),
                            Symbol = symbol,
                            DecimalPlaces = decimalPlaces,
                            PositiveRepresentation = positiveRepresentation,
                            NegativeRepresentation = negativeRepresentation,
                        };
                    }
                    else
                    {
                        var decimalPlaces = CalcDecimalPlaces(sectionFormat, zones);
                        format = new NumericFormat
                        {
                            Format = sectionFormat,
                            Value = GetValueFormat(sectionFormat, valueZone),
                            Prefix = GetPrefixFormat(sectionFormat, valueZone),
                            Suffix = GetSuffixFormat(sectionFormat, valueZone),
                            DecimalPlaces = decimalPlaces,
                        };
                    }
                }
            }
            else
            {
                // No Value zone: only the raw text is kept, as for "@", "General" or an empty
                // section.
                format = new SectionFormat { Format = sectionFormat };
            }
            return format;
        }

        // cut the customFormat on section by ';' character parsing it
        private static IEnumerable<string> GetSectionsFormats(string customFormat)
        {
            var formats = new List<string>();
            try
            {
                int start = 0;
                int pos = 0;
                // Each pass cuts from start to the next separator, or to the end once none is
                // left; that last cut is made with pos -1, which ends the loop. A trailing ';'
                // yields a final empty section, so "0;0;" gives three sections.
                while (pos >= 0)
                {
                    pos = FindSectionSeparator(customFormat, start);
                    formats.Add(customFormat.Substring(start, pos >= 0 ? pos - start : customFormat.Length - start));
                    start = pos + 1;
                }
            }
            catch (Exception)
            {
            }
            // Anything thrown while cutting is swallowed and the sections cut so far are returned;
            // for a null code that is an empty list.
            return formats;
        }
        // find the character index of next section separator ';'
        static int FindSectionSeparator(string customFormat, int startPos = 0)
        {
            // These flags carry state across the scan: inside a quoted run ';' is plain text, and
            // outside it a backslash hides the next ';' or quote. For 0"a;b";0 the ';' at 3 lies
            // inside quotes, so 6 is returned.
            bool escaped = false;
            bool quotation = false;
            var res = customFormat.Skip(startPos).FindIndex(
                ch =>
                {
                    var isFind = false;
                    switch (ch)
                    {
                        case ';':
                            isFind = !escaped && !quotation;
                            break;
                        case '"':
                            if (!escaped)
                            {
                                quotation = !quotation;
                            }
                            escaped = false;
                            break;
                        // A second backslash clears the flag again, so a doubled backslash does
                        // not hide the character after it.
                        case '\\':
                            if (!quotation)
                            {
                                escaped = !escaped;
                            }
                            break;
                        default:
                            escaped = false;
                            break;
                    }
                    return isFind;
                });
            // The index from FindIndex counts from startPos, so it is shifted back to an index in
            // the whole string.
            if (res < 0)
            {
                return -1;
            }
            return res + startPos;
        }

        // parse the section cut from the customFormat
        // create zones structure
        private static IEnumerable<Zone> ParseZones(string sectionFormat, int startPos = 0)
        {
            // Two passes: the first records literal zones in order of position, and the second
            // finds digit and date symbols outside all of them and adds one Value zone from the
            // first such symbol to the last.
            var zones = new List<Zone>();
            {
                // At most one of these modes is open at a time, because each opener checks that
                // the others are off; the shared start holds the opening index of whichever mode
                // is open.
                bool quotation = false;
                bool scope = false;
                bool escaped = false;
                bool repeater = false;
                bool space = false;
                int start = -1;
                int end = -1;
                sectionFormat.Skip(startPos).ForEach(
                    (ch, pos) =>
                    {
                        switch (ch)
                        {
                            // 'escaped symbol' or 'repeated symbol'
                            case '\\':
                                // An opener met inside another mode, or a backslash right after a
                                // backslash, goes to default, where it closes a pending escape,
                                // repeat or space zone as that zone's second character; "\\\\"
                                // thus gives one EscapedSymbol zone (0,1).
                                if (!quotation && !scope && !repeater && !space && !escaped)
                                {
                                    escaped = true;
                                    start = startPos + pos;
                                }
                                else
                                {
                                    goto default;
                                }
                                break;
                            // 'space symbol'
                            case '_':
                                // '_' starts a two-character SpaceSymbol zone, so "_)" covers the
                                // underscore and the parenthesis.
                                if (!quotation && !scope && !repeater && !escaped && !space)
                                {
                                    space = true;
                                    start = startPos + pos;
                                }
                                else
                                {
                                    goto default;
                                }
                                break;
                            // 'scope symbol'; may be '$' character initializer
                            case '[':
                            case ']':
                                // A ']' with no scope open, or a '[' inside an open scope, changes
                                // nothing; a closed scope includes both brackets, so "[Red]" gives
                                // (0,4).
                                if (!quotation && !escaped && !repeater && !space)
                                {
                                    if (!scope)
                                    {
                                        scope = ch == '[';
                                        if (scope)
                                        {
                                            start = startPos + pos;
                                        }
                                    }
                                    else
                                    {
                                        scope = ch != ']';
                                        if (!scope)
                                        {
                                            end = startPos + pos;
                                            zones.Add(
                                                new Zone
                                                {
                                                    Type = ZoneType.Scope,
                                                    Range = new Range(start, end),
                                                });
                                        }
                                    }
                                }
                                else
                                {
                                    goto default;
                                }
                                break;
                            // 'repeated symbol'
                            case '*':
                                // '*' starts a two-character RepeatedSymbol zone together with the
                                // character after it.
                                if (!quotation && !scope && !escaped && !space && !repeater)
                                {
                                    repeater = true;
                                    start = startPos + pos;
                                }
                                else
                                {
                                    goto default;
                                }
                                break;
                            // quotation symbol
                            case '"':
                                // Quotes pair up in order, and the zone includes both quote
                                // characters; a quote or scope still open at the end of the
                                // section adds no zone.
                                if (!scope && !escaped && !repeater && !space)
                                {
                                    if (!quotation)
                                    {
                                        quotation = true;
                                        start = startPos + pos;
                                    }
                                    else
                                    {
                                        quotation = false;
                                        end = startPos + pos;
                                        zones.Add(
                                            new Zone
                                            {
                                                Type = ZoneType.Quotation,
                                                Range = new Range(start, end),
                                            });
                                    }
                                }
                                else
                                {
                                    goto default;
                                }
                                break;
                            // Closes a pending escape, repeat or space zone on the very next
                            // character, whatever it is; only one of these flags can be set, so at
                            // most one zone is added here.
                            default:
                                if (escaped)
                                {
                                    escaped = false;
                                    end = startPos + pos;
                                    zones.Add(
                                        new Zone
                                        {
                                            Type = ZoneType.EscapedSymbol,
                                            Range = new Range(start, end),
                                        });
                                }
                                if (repeater)
                                {
                                    repeater = false;
                                    end = startPos + pos;
                                    zones.Add(
                                        new Zone
                                        {
                                            Type = ZoneType.RepeatedSymbol,
                                            Range = new Range(start, end),
                                        });
                                }
                                if (space)
                                {
                                    space = false;
                                    end = startPos + pos;
                                    zones.Add(
                                        new Zone
                                        {
                                            Type = ZoneType.SpaceSymbol,
                                            Range = new Range(start, end),
                                        });
                                }
                                break;
                        }
                    });
            }
            {
                // Range.Invalid has StartPos -1, marking that no symbol has been seen yet; later
                // matches only move EndPos. The lambda captures these struct locals, so its field
                // writes change the locals themselves.
                Range digitRange = Range.Invalid;
                Range dateRange = Range.Invalid;
                sectionFormat.Skip(startPos).ForEach(
                    (ch, pos) =>
                    {
                        // pos counts from the skip point, so startPos is added to get the section
                        // index that the zone ranges use.
                        pos += startPos;
                        if (c_digitSymbols.Any(c => c == ch))
                        {
                            // Symbols inside any literal zone are ignored, which keeps quoted text
                            // and scopes out of the Value zone.
                            if (zones.All(z => !z.Range.InRange(pos)))
                            {
                                digitRange.EndPos = pos;
                                if (digitRange.StartPos < 0)
                                {
                                    digitRange.StartPos = pos;
                                }
                            }
                        }
                        else if (c_dateSymbols.Any(c => c == ch) && zones.All(z => !z.Range.InRange(pos)))
                        {
                            dateRange.EndPos = pos;
                            if (dateRange.StartPos < 0)
                            {
                                dateRange.StartPos = pos;
                            }
                        }
                    });
                // The Value zone spans from the earliest to the latest symbol of either kind,
                // including anything between them: "h:mm" gives (0,3), and 0 followed by a quoted
                // "kg" gives only (0,0).
                if (digitRange.IsValid || dateRange.IsValid)
                {
                    var unionRange = digitRange.IsValid && dateRange.IsValid
                        ? Range.Union(digitRange, dateRange)
                        : digitRange.IsValid ? digitRange : dateRange;
                    var zone = new Zone
                    {
                        Type = ExcelCellFormat.ZoneType.Value,
                        Range = unionRange
                    };
                    // The zone goes before the first zone that starts after it; if none does, it
                    // goes to the front of a non-empty list or is added to an empty one.
                    int insertPos = zones.FindIndex(z => z.Range.StartPos > unionRange.StartPos);
                    if (insertPos < 0 && zones.Count > 0)
                    {
                        insertPos = 0;
                    }
                    if (insertPos >= 0)
                    {
                        zones.Insert(insertPos, zone);
                    }
                    else
                    {
                        zones.Add(zone);
                    }
                }
            }
            return zones;
        }

        // find the section (in cutted from customFormat) the main value format - '0', '?', '#', 'h', 'm', 's', 'd', 'y', 'H', 'M', 'S', 'D', 'Y' symbols are only
        private static string GetValueFormat(string sectionFormat, Zone valueZone)
        {
            // Returns the whole Value zone text, which can include literals lying between the
            // first and last symbol.
            return sectionFormat.Substring(valueZone.Range.StartPos, valueZone.Range.Length);
        }

        // find the cutted section prefix the main value format as of escaped symbols or others
        private static string GetPrefixFormat(string sectionFormat, Zone valueZone)
        {
            // Everything before the Value zone, literals and scopes included; for "$#,##0" it is
            // "$".
            if (valueZone.Range.StartPos <= 0)
            {
                return string.Empty;
            }
            return sectionFormat.Substring(0, valueZone.Range.StartPos);
        }

        // find the cutted section suffix the main value format as of escaped symbols or others
        private static string GetSuffixFormat(string sectionFormat, Zone valueZone)
        {
            // Everything after the Value zone; for "0.00%" it is "%", and it is empty when the
            // zone reaches the last character.
            if (valueZone.Range.EndPos >= sectionFormat.Length - 1)
            {
                return string.Empty;
            }
            return sectionFormat.Substring(valueZone.Range.EndPos + 1);
        }

        // check if the cutted section using the date/time as of 'value'
        private static bool IsDateValue(string sectionFormat, Zone valueZone)
        {
            // Only the first character of the Value zone decides: "h:mm" is a date, while "0 h" is
            // not.
            var valueFormat = GetValueFormat(sectionFormat, valueZone);
            return !string.IsNullOrEmpty(valueFormat)
                ? c_dateSymbols.Contains(valueFormat[0])
                : false;
        }

        // check if the cutted section having the percentage specialization
        private static int FindPercentageSymbol(string sectionFormat, IEnumerable<Zone> zones)
        {
            // A '%' counts only outside every literal zone, so a quoted or escaped '%' does not
            // make a percentage; the callback returns false once a '%' has been recorded.
            int res = -1;
            sectionFormat.ForEach(
                (ch, pos) =>
                {
                    var isPercentage = ch == '%' && zones.All(
                        z => !z.Range.InRange(pos) || z.Type == ZoneType.Value);
                    if (isPercentage)
                    {
                        res = pos;
                    }
                    return !isPercentage;
                });
            return res;
        }

        // check if the scection using the currency/cost representation
        private static Range FindCurrencySymbol(string sectionFormat, IEnumerable<Zone> zones)
        {
            // Three independent searches; among the valid results the one starting earliest wins,
            // and on a tie OrderBy keeps array order, so the bare '$' comes first.
            var res = new[] {
                FindDirrectDollarCurrencySymbol(sectionFormat, zones),
                FindCurrencyScopedSymbol(sectionFormat, zones),
                FindPredefinedCurrencySymbol(sectionFormat, zones)
            };
            var res_valid = res.Where(r => r.IsValid).OrderBy(r => r.StartPos);
            return res_valid.Any() ? res_valid.First() : ExcelCellFormat.Range.Invalid;
        }
        // direct dollar character $ in the cutted section format means 'currency/cost' representation 
        private static Range FindDirrectDollarCurrencySymbol(string sectionFormat, IEnumerable<Zone> zones)
        {
            // Only a '$' outside literal zones counts here; an escaped "\$", a quoted "$" and the
            // '$' of a "[$...]" scope are all skipped.
            Range res = Range.Invalid;
            sectionFormat.ForEach(
                (ch, pos) =>
                {
                    var isCurrency = ch == '$' && zones.All(
                        z => !z.Range.InRange(pos) || z.Type == ZoneType.Value);
                    if (isCurrency)
                    {
                        res = new Range(pos, pos);
                    }
                    return !isCurrency;
                });
            return res;
        }
        // in the cutted section format scope '[$-XXX]' in face '$' character after '[' character means
        // follow symbol (up to '-' or ']' character) to be treated as 'currency/cost' representation
        private static Range FindCurrencyScopedSymbol(string sectionFormat, IEnumerable<Zone> zones)
        {
            Range res = Range.Invalid;
            // Uses the first Scope zone whose character after '[' is '$'; that index always
            // exists, since a closed scope has at least two characters.
            var zone = zones.FirstOrDefault(z => z.Type == ZoneType.Scope && sectionFormat[z.Range.StartPos + 1] == '$');
            if (zone != null)
            {
                // For "[$abc-1]" (0,7) the search covers indexes 2 to 6, finds '-' at 5 and
                // returns (2,4), "abc"; "[$abc]" also gives (2,4). "[$-1]" gives (2,1), which is
                // invalid, so a scope with nothing before the '-' yields no symbol.
                var pos = zone.Range.StartPos + 2;
                if (pos < zone.Range.EndPos)
                {
                    var endPos = sectionFormat.IndexOf('-', pos, zone.Range.EndPos - pos);
                    var range_end = endPos >= pos ? endPos - 1 : zone.Range.EndPos - 1;
                    res = new Range(pos, range_end);
                }
            }
            return res;
        }
        // predefined collection of known currency signs. check if any of them is occured
        // in the escaped symbol or the quotated text in the section cutted from customFormat
        private static Range FindPredefinedCurrencySymbol(string sectionFormat, IEnumerable<Zone> zones)
        {
            Range res = Range.Invalid;
            // ExcelUtils.PredefinedCurrencySymbols supplies the candidates; they are looked for
            // only inside escaped, quoted and repeated-symbol zones.
            var predefinedSymbols = ExcelUtils.PredefinedCurrencySymbols();
            zones.Where(z => z.Type == ZoneType.EscapedSymbol || z.Type == ZoneType.Quotation || z.Type == ZoneType.RepeatedSymbol).ForEach(
                z => predefinedSymbols.ForEach(
                    symbol =>
                    {
                        // The search window skips the zone's first character. For escaped and
                        // repeated zones that leaves only the character after the marker; for a
                        // quotation it leaves the text between the quotes. Each match overwrites
                        // res, so the last one found is returned.
                        var pos = sectionFormat.IndexOf(symbol, z.Range.StartPos + 1, z.Type == ZoneType.Quotation ? z.Range.Length - 2 : z.Range.Length - 1, StringComparison.Ordinal);
                        if (pos >= z.Range.StartPos + 1)
                        {
                            var endPos = pos + symbol.Length - 1;
                            res = new Range(pos, endPos);
                        }
                    }));
            return res;
        }

        // find the decimal separator '.' in the cutted section format
        private static int FindDecimalSeparator(string sectionFormat, IEnumerable<Zone> zones)
        {
            // A '.' counts only inside the Value zone and outside every other zone, so a quoted
            // '.' or one in the prefix is ignored; with no Value zone the result is -1.
            int res = -1;
            if (zones.FirstOrDefault(z => z.Type == ZoneType.Value) != null)
            {
                sectionFormat.ForEach(
                    (ch, pos) =>
                    {
                        var isDecimalSeparator = ch == '.' && zones.All(
                            z => z.Type == ZoneType.Value
                                ? z.Range.InRange(pos)
                                : !z.Range.InRange(pos)
                            );
                        if (isDecimalSeparator)
                        {
                            res = pos;
                        }
                        return !isDecimalSeparator;
                    });
            }
            return res;
        }
        // calculate how many '0' character being after decimal separator
        // in order to find how many decimal places must be used
        private static int CalcDecimalPlaces(string sectionFormat, IEnumerable<Zone> zones)
        {
            // Counts '0' from the separator to the end of the Value zone, skipping literal zones;
            // '#' and '?' are not counted, so "0.0#" gives 1, "0.00%" gives 2, and a section with
            // no separator gives 0.
            int res = 0;
            int decimalSeparatorPos = FindDecimalSeparator(sectionFormat, zones);
            if (decimalSeparatorPos >= 0)
            {
                // Not null here, since FindDecimalSeparator returns -1 when there is no Value
                // zone.
                var valueZone = zones.FirstOrDefault(z => z.Type == ZoneType.Value);
                sectionFormat.Skip(decimalSeparatorPos).ForEach(
                    (ch, pos) =>
                    {
                        pos += decimalSeparatorPos;
                        // The callback returns false at the first index past the Value zone.
                        var not_zero_value = pos <= valueZone.Range.EndPos;
                        if (not_zero_value)
                        {
                            if (ch == '0' && zones.All(
                                z => !z.Range.InRange(pos) || z.Type == ZoneType.Value))
                            {
                                ++res;
                            }
                        }
                        return not_zero_value;
                    });
            }
            return res;
        }

        /// <summary>
        /// Maps the computed side and spacing to one of four members of the library's positive
        /// enum.
        /// </summary>
        private static Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation CalcPositiveCurrencyRepresentation(
            string sectionFormat, IEnumerable<Zone> zones, Range currencySymbolRange)
        {
            var format = CalcCurrencyRepresentation(sectionFormat, zones, currencySymbolRange);
            if (format.BeforeValue)
            {
                return format.UseSpace
                    ? Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolBeforeValueWithSpace
                    : Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolBeforeValue;
            }
            else
            {
                return format.UseSpace
                    ? Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolAfterValueWithSpace
                    : Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolAfterValue;
            }
        }

        /// <summary>
        /// Uses the same side and spacing as the positive case; any minus sign or bracket in the
        /// section plays no part in the choice.
        /// </summary>
        private static Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation CalcNegativeCurrencyRepresentation(
            string sectionFormat, IEnumerable<Zone> zones, Range currencySymbolRange)
        {
            var format = CalcCurrencyRepresentation(sectionFormat, zones, currencySymbolRange);
            if (format.BeforeValue)
            {
                return format.UseSpace
                    ? Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolAndMinusAfterValueWithSpace
                    : Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueWithMinusAfterValue;
            }
            else
            {
                return format.UseSpace
                    ? Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeValueWithSymbolWithSpaceAfter
                    : Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeValueWithSymbolAfterValue;
            }
        }

        private static CurrencySymbolRepresentation CalcCurrencyRepresentation(
            string sectionFormat, IEnumerable<Zone> zones, Range currencySymbolRange)
        {
            var repesentation = new CurrencySymbolRepresentation
            {
                BeforeValue = true,
                UseSpace = false
            };

            int currencySymbolPos = currencySymbolRange.StartPos;
            // BuildSection calls this only after finding a Value zone, so valueZone is not null;
            // only the symbol's first index is compared with it.
            var valueZone = zones.FirstOrDefault(z => z.Type == ZoneType.Value);
            // A symbol inside the Value zone sits among the digits. It counts as before the value
            // when it comes before the decimal separator, or, with no separator, when it is at or
            // left of the midpoint; spacing is not checked in this branch. For a zone (0,6) with
            // no separator, a symbol at 3 is before, since 3 <= 3, and one at 4 is after.
            if (valueZone.Range.InRange(currencySymbolPos))
            {
                var decimalSeparatorPos = FindDecimalSeparator(sectionFormat, zones);
                // FindDecimalSeparator only returns indexes inside the Value zone, so this test
                // fails only when it returns -1.
                if (decimalSeparatorPos >= valueZone.Range.StartPos)
                {
                    repesentation.BeforeValue = currencySymbolPos < decimalSeparatorPos;
                }
                else
                {
                    repesentation.BeforeValue = currencySymbolPos <= (valueZone.Range.StartPos + valueZone.Range.EndPos) / 2;
                }
            }
            else
            {
                // Outside the Value zone the side comes from the start positions, and the gap
                // between symbol and value is then searched for a plain space or a SpaceSymbol
                // zone.
                repesentation.BeforeValue = currencySymbolPos < valueZone.Range.StartPos;

                var startSpaceSearchPos = repesentation.BeforeValue
                    ? currencySymbolRange.EndPos + 1
                    : valueZone.Range.EndPos + 1;
                var endSpaceSearchPos = repesentation.BeforeValue
                    ? valueZone.Range.StartPos - 1
                    : currencySymbolRange.StartPos - 1;
                bool found = false;
                // For "$ 0.00" the symbol is (0,0) and the value (2,5), so only index 1 is
                // checked, and its space sets UseSpace; for "$-#,##0" the gap holds '-'. In "$0"
                // the gap is empty and the first index already lies past its end.
                sectionFormat.Skip(startSpaceSearchPos).ForEach(
                    (ch, pos) =>
                    {
                        pos += startSpaceSearchPos;
                        var not_end = pos <= endSpaceSearchPos;
                        if (not_end)
                        {
                            found = ch == ' ' || zones.Any(z => z.Type == ZoneType.SpaceSymbol && z.Range.InRange(pos));
                        }
                        return not_end && !found;
                    });
                repesentation.UseSpace = found;
            }
            return repesentation;
        }

        #region Presets

        /// <summary>
        /// Gives code text for the members with a case; any other member returns the empty string,
        /// which Build turns into one plain SectionFormat with an empty Format in all four slots.
        /// </summary>
        private static string GetPredefinedFormatText(PredefinedFormats predefinedFormat)
        {
            string customFormat = string.Empty;
            switch (predefinedFormat)
            {
                case PredefinedFormats.Numeric:
                    customFormat = "0";
                    break;
                case PredefinedFormats.Numeric2Decimals:
                    customFormat = "0.00";
                    break;
                case PredefinedFormats.Currency:
                    // In the second section '-' sits between '$' and the digits, so that section's
                    // Prefix is "$-" and its symbol is still found at 0.
                    customFormat = "$#,##0;$-#,##0";
                    break;
                case PredefinedFormats.CurrencyRed:
                    customFormat = "$#,##0;[Red]$-#,##0";
                    break;
                case PredefinedFormats.Currency2Decimals:
                    customFormat = "$#,##0.00;$-#,##0.00";
                    break;
                case PredefinedFormats.CurrencyRed2Decimals:
                    customFormat = "$#,##0.00;[Red]$-#,##0.00";
                    break;
                case PredefinedFormats.Percentage:
                    customFormat = "0%";
                    break;
                case PredefinedFormats.Percentage2Decimals:
                    customFormat = "0.00%";
                    break;
            }
            return customFormat;
        }

        /// <summary>
        /// Places the already quoted symbol and an escaped space around the value; a member without
        /// a case falls back to the symbol before the value. SymbolAfterValueWithSpace with a
        /// quoted "$" and "0.00" gives 0.00\ "$".
        /// </summary>
        private static string BuildCurrencyPositiveSectionFormat(
            Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation format,
            string symbol,
            string value)
        {
            string beforeValue = string.Empty;
            string afterValue = string.Empty;
            // A backslash-escaped space, so the space is a literal; read back, it forms an
            // EscapedSymbol zone, and the spacing check in CalcCurrencyRepresentation still sees
            // its ' '.
            string space = "\\ ";
            switch (format)
            {
                case Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolBeforeValue:
                    beforeValue = symbol;
                    break;
                case Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolAfterValue:
                    afterValue = symbol;
                    break;
                case Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolBeforeValueWithSpace:
                    beforeValue = symbol + space;
                    break;
                case Elnerex.AddInLibrary.Data.PositiveCurrencyRepresentation.SymbolAfterValueWithSpace:
                    afterValue = space + symbol;
                    break;
                default:
                    beforeValue = symbol;
                    break;
            }
            return beforeValue + value + afterValue;
        }

        /// <summary>
        /// Builds the negative section from fixed pieces around the value; a member without a case
        /// gets minus and symbol before the value. With a quoted "$" and value "0",
        /// SymbolBeforeValueInBrackets gives ("$"0), and MinusBeforeValueWithSymbolAfterValue gives
        /// -0"$".
        /// </summary>
        private static string BuildCurrencyNegativeSectionFormat(
            Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation format,
            string symbol,
            string value)
        {
            string beforeValue = string.Empty;
            string afterValue = string.Empty;
            string space = "\\ ";
            switch (format)
            {
                // Brackets and '-' are written unescaped; when read back they fall outside every
                // zone and outside the Value zone, so they end up in Prefix or Suffix.
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueInBrackets:
                    beforeValue = "(" + symbol;
                    afterValue = ")";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeSymbolBeforeValue:
                    beforeValue = "-" + symbol;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueWithMinusAfterValue:
                    beforeValue = symbol + "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueWithMinus:
                    beforeValue = symbol;
                    afterValue = "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeValueInBracketsAfterValue:
                    beforeValue = "(";
                    afterValue = symbol + ")";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeValueWithSymbolAfterValue:
                    beforeValue = "-";
                    afterValue = symbol;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeSymbolAfterValue:
                    afterValue = "-" + symbol;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolAfterValueWithMinus:
                    afterValue = symbol + "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeValueWithSymbolWithSpaceAfter:
                    beforeValue = "-";
                    afterValue = space + symbol;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeSymbolWithSpaceAfterValue:
                    beforeValue = "-" + symbol + space;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolAfterwardWithSpaceAndMinus:
                    afterValue = space + symbol + "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolAfterValueWithSpaceAndMinus:
                    beforeValue = symbol + space;
                    afterValue = "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolAndMinusAfterValueWithSpace:
                    beforeValue = symbol + space + "-";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.MinusBeforeSymbolWithSpaceBeforeValue:
                    afterValue = "-" + space + symbol;
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueInBracketsWithSpaceAfter:
                    beforeValue = "(" + symbol + space;
                    afterValue = ")";
                    break;
                case Elnerex.AddInLibrary.Data.NegativeCurrencyRepresentation.SymbolBeforeValueInBracketsWithSpaceBefore:
                    beforeValue = "(";
                    afterValue = space + symbol + ")";
                    break;
                default:
                    beforeValue = "-" + symbol;
                    break;
            }
            return beforeValue + value + afterValue;
        }

        #endregion

        #endregion
    }
}
