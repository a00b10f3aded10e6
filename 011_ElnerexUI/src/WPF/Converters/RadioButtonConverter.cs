/*
 * Value converters that bind one shared value to a group of radio buttons, each converter instance
 * holding the option for one button. The boolean forms compare the bound value with the option.
 * When writing back, the plain form writes the option for a checked button, and the reverse form
 * for an unchecked one. All other cases return Binding.DoNothing. The visibility forms chain a
 * boolean form with BooleanToVisibilityConverter through a SequenceConverter. ProvideValue returns
 * the instance, so each can be written inline in XAML with its option as constructor argument.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

namespace Elnerex.UI.WPF.Converters
{
	[ValueConversion(typeof(object), typeof(bool))]
	public class RadioToBooleanConverter : MarkupExtension, IValueConverter
	{
		public RadioToBooleanConverter(object optionValue)
		{
			OptionValue = optionValue;
		}

		public object OptionValue { get; }

		public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// A null source value is compared safely, because the static Equals is used.
			return object.Equals(value, OptionValue);
		}

		public virtual object ConvertBack(object isChecked, Type targetType, object parameter, CultureInfo culture)
		{
			// If the source is "B" and the user checks the "A" button, that button's converter
			// writes "A". Meanwhile the "B" button turning false yields DoNothing, so it cannot
			// overwrite "A". A null or non-bool isChecked throws.
			return (bool) isChecked ? OptionValue : Binding.DoNothing;
		}

		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			return this;
		}
	}

	[ValueConversion(typeof(object), typeof(bool))]
	public class RadioToReverseBooleanConverter : RadioToBooleanConverter
	{
		public RadioToReverseBooleanConverter(object optionValue) : base(optionValue)
		{
		}

		public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return !object.Equals(value, OptionValue);
		}

		public override object ConvertBack(object isChecked, Type targetType, object parameter, CultureInfo culture)
		{
			// The inverse case: only an unchecked state writes the option back.
			return (bool) isChecked ? Binding.DoNothing : OptionValue;
		}
	}

	[ValueConversion(typeof(object), typeof(Visibility))]
	public class RadioToVisibilityConverter : MarkupExtension, IValueConverter
	{
		/// <summary>
		/// Replaced in the constructor, and the reverse subclass replaces it again after the base
		/// constructor has run.
		/// </summary>
		protected SequenceConverter Impl { get; set; } = new SequenceConverter();

		public RadioToVisibilityConverter(object optionValue)
		{
			Impl = new SequenceConverter
			{
				Sequence = new List<IValueConverter>
				{
					new RadioToBooleanConverter(optionValue),
					new BooleanToVisibilityConverter()
				}
			};
		}

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return Impl.Convert(value, targetType, parameter, culture);
		}

		/// <summary>
		/// Back-conversion runs BooleanToVisibilityConverter first, so Visible becomes true and
		/// then the option value. Any other visibility becomes false and then DoNothing.
		/// </summary>
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return Impl.ConvertBack(value, targetType, parameter, culture);
		}

		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			return this;
		}
	}

	[ValueConversion(typeof(object), typeof(Visibility))]
	public class RadioToReverseVisibilityConverter : RadioToVisibilityConverter
	{
		public RadioToReverseVisibilityConverter(object optionValue) : base(optionValue)
		{
			Impl = new SequenceConverter
			{
				Sequence = new List<IValueConverter>
				{
					new RadioToReverseBooleanConverter(optionValue),
					new BooleanToVisibilityConverter()
				}
			};
		}
	}
}
