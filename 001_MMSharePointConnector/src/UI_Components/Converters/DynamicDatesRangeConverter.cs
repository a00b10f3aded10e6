/*
 * Turns stored date-range keys into localized display labels for WPF bindings, and turns labels
 * back into keys. The instance Convert hands string values to the static lookup, and ConvertBack
 * searches the same table by label. ProvideValue lets XAML use the class inline as a converter.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Markup;

using Elnerex;
using MMSharePointConnector.Properties;

namespace MMSharePointConnector.UI_Components.Converters
{
	[ValueConversion(typeof(string), typeof(string))]
	public class DynamicDatesRangeConverter : MarkupExtension, IValueConverter
	{
		/// <summary>
		/// The empty key stands for the "any date" choice.
		/// </summary>
		public static readonly Dictionary<string, string> DatesRangeNames = new Dictionary<string, string>
		{
			{ string.Empty, Resources.DateRange_Any },
			{ "LastMonth", Resources.DateRange_LastMonth },
			{ "LastWeek", Resources.DateRange_LastWeek },
			{ "Yesterday", Resources.DateRange_Yesterday },
			{ "Today", Resources.DateRange_Today },
			{ "Tomorrow", Resources.DateRange_Tomorrow },
			{ "ThisWeek", Resources.DateRange_ThisWeek },
			{ "NextWeek", Resources.DateRange_NextWeek },
			{ "ThisMonth", Resources.DateRange_ThisMonth },
			{ "NextMonth", Resources.DateRange_NextMonth },
			{ "BeforeToday", Resources.DateRange_BeforeToday },
			{ "AfterToday", Resources.DateRange_AfterToday },
			{ "OnOrBeforeToday", Resources.DateRange_OnOrBeforeToday },
			{ "OnOrAfterToday", Resources.DateRange_OnOrAfterToday }
		};

		public static string Convert(string valueString)
		{
			// An unknown key leaves the output null, so "Someday" yields an empty string.
			DatesRangeNames.TryGetValue(valueString, out string humanReadableValue);
			return humanReadableValue ?? string.Empty;
		}

		public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			var humanReadableValue = string.Empty;

			// A null or non-string value fails this test, so it yields an empty string.
			if (value is string)
				humanReadableValue = Convert(value as string);

			return humanReadableValue;
		}

		public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// The index is a position in the table's enumeration order, and ElementAt walks that
			// same order. Unmatched text returns the empty key.
			var index = DatesRangeNames.FindIndex(kvp => kvp.Value == (string)value);
			if (index < 0) return string.Empty;
			return DatesRangeNames.ElementAt(index).Key;
		}

		/// <summary>
		/// Returning the instance makes it the converter that XAML markup receives.
		/// </summary>
		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			return this;
		}
	}
}
