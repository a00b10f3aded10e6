/*
 * Converts TopicField values to localized names for WPF bindings and turns a chosen name back into
 * its TopicField. One static table drives both directions: the static Convert serves code and the
 * binding Convert alike, while ConvertBack searches the same table by name. ProvideValue returns
 * the instance so XAML can use it inline.
 */
using Elnerex;
using Elnerex.RemoteData;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Markup;

namespace MMSharePointConnector.UI_Components.Converters
{
    [ValueConversion(typeof(TopicField), typeof(string))]
    public class TopicFieldConverter : MarkupExtension, IValueConverter
    {
        /// <summary>
        /// Names for each TopicField that can be displayed; a field left out here converts to an
        /// empty string.
        /// </summary>
        private static Dictionary<TopicField, string> TopicFieldNames { get; }
            = new Dictionary<TopicField, string>
            {
                { TopicField.Text, Properties.Resources.TopicFieldText },
                { TopicField.Tag, Properties.Resources.TopicFieldTag },
                { TopicField.Icon, Properties.Resources.TopicFieldIcon },
                { TopicField.Hyperlink, Properties.Resources.TopicFieldHyperlink },
                { TopicField.PropertyText, Properties.Resources.TopicFieldPropertyText },
                { TopicField.PropertyMultilineText, Properties.Resources.TopicFieldPropertyMultilineText },
                { TopicField.PropertyDate, Properties.Resources.TopicFieldPropertyDate },
                { TopicField.PropertyDateTime , Properties.Resources.TopicFieldPropertyDateTime },
                { TopicField.PropertyNumber, Properties.Resources.TopicFieldPropertyNumber },
                { TopicField.PropertyInteger, Properties.Resources.TopicFieldPropertyInteger },
                { TopicField.PropertyPercentage, Properties.Resources.TopicFieldPropertyPercentage },
                { TopicField.PropertyCurrency, Properties.Resources.TopicFieldPropertyCurrency },
                { TopicField.PropertyList, Properties.Resources.TopicFieldPropertyList },
                { TopicField.PropertyBoolean, Properties.Resources.TopicFieldPropertyBoolean },
                { TopicField.Priority, Properties.Resources.TopicFieldPriority },
                { TopicField.Progress, Properties.Resources.TopicFieldProgress },
                { TopicField.StartDate, Properties.Resources.TopicFieldStartDate },
                { TopicField.DueDate, Properties.Resources.TopicFieldDueDate },
                { TopicField.Resource, Properties.Resources.TopicFieldResource },
                { TopicField.Notes, Properties.Resources.TopicFieldNotes },
                { TopicField.Comments, Properties.Resources.TopicFieldComments },
            };

        /// <summary>
        /// Static so code outside bindings can get a field's name without an instance; TryGetValue
        /// leaves null for an unmapped field, which becomes an empty string.
        /// </summary>
        public static string Convert(TopicField field)
        {
            TopicFieldNames.TryGetValue(field, out var topicFieldName);
            return topicFieldName ?? string.Empty;
        }

        public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var result = string.Empty;

            // Anything other than a TopicField, including null, converts to an empty string.
            if (value is TopicField topicField)
                result = Convert(topicField);

            return result;
        }

        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The value is cast to string before comparing, so a null value searches for a null
            // name; the index of the first matching entry is then used with ElementAt on the same
            // dictionary.
            var index = TopicFieldNames.FindIndex(kvp => kvp.Value == (string)value);

            // Text that matches no name falls back to PropertyText rather than failing the
            // binding.
            return index >= 0
                ? TopicFieldNames.ElementAt(index).Key
                : TopicField.PropertyText;
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
