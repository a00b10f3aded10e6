/*
 * Shows a display name for a raw value in a multi-binding: values[0] is the raw string and an
 * optional values[1] dictionary maps it to its name. A value missing from the dictionary shows
 * unchanged, while a non-string first value or no values at all shows an empty string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;

namespace MMSharePointConnector.UI_Components.Converters
{
    [ValueConversion(typeof(string), typeof(string))]
    public class ValueToNameConverter : MarkupExtension, IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var result = string.Empty;

            if (values == null || values.Length == 0)
                return result;

            if (values[0] is string valueName)
            {
                if (values.Length > 1 && values[1] is IReadOnlyDictionary<string, string> dictionary)
                {
                    // A found name returns at once; otherwise the raw name is used below.
                    if (dictionary.TryGetValue(valueName, out result))
                        return result;
                }

                result = valueName;
            }

            return result;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
