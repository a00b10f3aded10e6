using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Convert between EmjPlannerPriority values and the corresponding string.
    /// </summary>
    [ValueConversion(typeof(EmjPlannerPriority), typeof(String))]
    public class PlannerTaskPriorityConverter : MarkupExtension, IValueConverter
    {
        #region IValueConverter     
        /// <summary>
        /// Convert the EmjPlannerPriority value into a string.
        /// </summary>
        /// <param name="priority">An EmjPlannerPriority.</param>
        /// <returns>The string value or null if it couldn't be converted.</returns>
        public static string Convert(EmjPlannerPriority priority)
        {
            // An unknown priority leaves localized null, which is returned as is.
            PlannerConstants.PriorityDefaultNames.TryGetValue(priority, out var localized);
            return localized;
        }

        /// <summary>
        /// Convert the EmjPlannerPriority value into a string.
        /// </summary>
        /// <param name="value">An EmjPlannerPriority.</param>
        /// <returns>The string value or null if it couldn't be converted.</returns>
        public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Values that are not an EmjPlannerPriority convert to an empty string rather than
            // null.
            string ret = string.Empty;
            if (value is EmjPlannerPriority priority)
            {
                ret = Convert(priority);
            }
            return ret;
        }

        /// <summary>
        /// Always returns EmjTodoStatus.NotStarted.
        /// </summary>
        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversion back ignores the input and always yields EmjTodoStatus.NotStarted.
            return EmjTodoStatus.NotStarted;
        }
        #endregion IValueConverter
        #region MarkupExtension
        /// <summary>
        /// Provides the value of this class, that is, the converter itself.
        /// </summary>
        /// <param name="serviceProvider">An IServiceProvider.</param>
        /// <returns>This class.</returns>
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // Returning the instance allows the converter to be used directly as a markup
            // extension in XAML.
            return this;
        }
        #endregion MarkupExtension 
    }
}
