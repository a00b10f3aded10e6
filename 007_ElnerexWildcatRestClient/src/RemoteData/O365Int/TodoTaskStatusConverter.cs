using System;
using System.Windows.Data;
using System.Windows.Markup;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [ValueConversion(typeof(EmjTodoStatus), typeof(string))]
    public class TodoTaskStatusConverter : MarkupExtension, IValueConverter
    {
        /// <summary>
        /// Shared by the binding overload below, and callable directly from code.
        /// </summary>
        public static string Convert(EmjTodoStatus status)
        {
            TodoConstants.StatusDefaultNames.TryGetValue(status, out var statusName);
            return statusName;
        }

        public virtual object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string name = string.Empty;

            if (value is EmjTodoStatus)
            {
                EmjTodoStatus status = (EmjTodoStatus)value;
                name = Convert(status);
            }

            return name;
        }

        public virtual object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return EmjTodoStatus.NotStarted;
        }

        /// <summary>
        /// Returning itself lets XAML use the converter inline as a markup extension, without
        /// declaring it as a resource.
        /// </summary>
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
