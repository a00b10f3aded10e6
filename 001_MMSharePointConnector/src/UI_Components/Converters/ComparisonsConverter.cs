/*
 * Turns a Comparisons operator into localized display text and back for WPF bindings, choosing one
 * of four text tables by the SPUtils.GeneralDataType passed as the converter parameter. Convert
 * and ConvertBack both go through GetDictionary, so a data type maps to the same table in both
 * directions, and an operator missing from that table shows as an empty string. ProvideValue
 * returns the instance itself, so XAML can use the converter inline as a markup extension instead
 * of declaring it as a resource.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Markup;
using Elnerex;
using static O365Comm.Connectors.Predicate;

namespace MMSharePointConnector.UI_Components.Converters
{
    [ValueConversion(typeof(Comparisons), typeof(string))]
    public class ComparisonsConverter : MarkupExtension, IValueConverter
    {
        /// <summary>
        /// Date wording for the six equality and ordering operators; the numeric table below covers
        /// the same six keys with numeric wording.
        /// </summary>
        private static Dictionary<Comparisons, string> DateComparisons { get; }
            = new Dictionary<Comparisons, string>
            {
                { Comparisons.Equals, Properties.Resources.ComparisonDateEquals },
                { Comparisons.NotEquals, Properties.Resources.ComparisonDateNotEquals },
                { Comparisons.LessThan, Properties.Resources.ComparisonDateLessThan },
                { Comparisons.LessThanEquals, Properties.Resources.ComparisonDateLessThanEqualTo },
                { Comparisons.GreaterThan, Properties.Resources.ComparisonDateGreaterThan },
                { Comparisons.GreaterThanEquals, Properties.Resources.ComparisonDateGreaterThanEqualTo },
            };

        private static Dictionary<Comparisons, string> NumericComparisons { get; }
            = new Dictionary<Comparisons, string>
            {
                { Comparisons.Equals, Properties.Resources.ComparisonNumericEqualTo },
                { Comparisons.NotEquals, Properties.Resources.ComparisonNumericNotEqualTo },
                { Comparisons.LessThan, Properties.Resources.ComparisonNumericLessThan },
                { Comparisons.LessThanEquals, Properties.Resources.ComparisonNumericLessThanEqualTo },
                { Comparisons.GreaterThan, Properties.Resources.ComparisonNumericGreaterThan },
                { Comparisons.GreaterThanEquals, Properties.Resources.ComparisonNumericGreaterThanEqualTo },
            };

        /// <summary>
        /// Text fields offer only equality and the two pattern operators, so ordering operators
        /// have no text here.
        /// </summary>
        private static Dictionary<Comparisons, string> TextComparisons { get; }
            = new Dictionary<Comparisons, string>
            {
                { Comparisons.Equals, Properties.Resources.ComparisonTextEqualTo },
                { Comparisons.NotEquals, Properties.Resources.ComparisonTextNotEqualTo },
                { Comparisons.Like, Properties.Resources.ComparisonTextLike },
                { Comparisons.BeginsWith, Properties.Resources.ComparisonTextBeginsWith },
            };

        /// <summary>
        /// Used for Boolean fields and for any data type GetDictionary does not name, so only
        /// Equals and NotEquals have text.
        /// </summary>
        private static Dictionary<Comparisons, string> DefaultComparisons { get; }
            = new Dictionary<Comparisons, string>
            {
                { Comparisons.Equals, Properties.Resources.ComparisonBooleanEquals },
                { Comparisons.NotEquals, Properties.Resources.ComparisonBooleanNotEquals },
            };

        private static Dictionary<Comparisons, string> GetDictionary(SPUtils.GeneralDataType dataType)
        {
            Dictionary<Comparisons, string> result = null;

            // Unknown is treated like Text and Calculated like Numeric; every path assigns a
            // table, so callers never get null.
            switch (dataType)
            {
                case SPUtils.GeneralDataType.Boolean:
                    result = DefaultComparisons;
                    break;
                case SPUtils.GeneralDataType.Unknown:
                case SPUtils.GeneralDataType.Text:
                    result = TextComparisons;
                    break;
                case SPUtils.GeneralDataType.Numeric:
                case SPUtils.GeneralDataType.Calculated:
                    result = NumericComparisons;
                    break;
                case SPUtils.GeneralDataType.Date:
                    result = DateComparisons;
                    break;
                default:
                    result = DefaultComparisons;
                    break;
            }

            return result;
        }

        public string Convert(Comparisons comparison, SPUtils.GeneralDataType dataType)
        {
            string result = null;

            // TryGetValue leaves result null for an operator the table lacks, e.g. LessThan with a
            // Boolean type, and the next line turns that into an empty string.
            GetDictionary(dataType).TryGetValue(comparison, out result);

            return result ?? string.Empty;
        }

        public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var result = string.Empty;

            // The value and the parameter must both be of these exact types; a missing parameter
            // yields an empty string rather than text from any table.
            if (value is Comparisons comparison && parameter is SPUtils.GeneralDataType dataType)
                result = Convert(comparison, dataType);

            return result;
        }

        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            Comparisons result = default;

            // Null or empty text, or a missing data type parameter, returns default(Comparisons)
            // without searching.
            if (value is string comparisonName && !string.IsNullOrEmpty(comparisonName) && parameter is SPUtils.GeneralDataType dataType)
            {
                var dictionary = GetDictionary(dataType);

                // FindIndex gives the position of the first entry whose text matches exactly, and
                // ElementAt reads the key at that position in the same dictionary; text not in the
                // type's table leaves the default.
                var index = dictionary.FindIndex(kvp => kvp.Value == comparisonName);

                if (index >= 0)
                    result = dictionary.ElementAt(index).Key;
            }

            return result;
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
