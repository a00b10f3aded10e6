/*
 * Chains value converters. Convert feeds each converter's output into the next in list order, and
 * ConvertBack does the same in reverse order. The targetType, parameter and culture are passed
 * unchanged to every step. A null Sequence throws, and an empty one returns the value as given.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace Elnerex.UI.WPF.Converters
{
	public class SequenceConverter : ISequenceValueConverter
	{
		public IEnumerable<IValueConverter> Sequence { get; set; }

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			var ret = value;
			foreach (var converter in Sequence)
			{
				ret = converter.Convert(ret, targetType, parameter, culture);
			}

			return ret;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			var ret = value;
			// For [A, B], Convert gives B(A(v)) and ConvertBack gives A.back(B.back(v)), undoing
			// the last step first.
			foreach (var converter in Sequence.Reverse())
			{
				ret = converter.ConvertBack(ret, targetType, parameter, culture);
			}

			return ret;
		}
	}
}
