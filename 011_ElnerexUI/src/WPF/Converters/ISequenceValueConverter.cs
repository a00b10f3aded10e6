using System.Collections.Generic;
using System.Windows.Data;

namespace Elnerex.UI.WPF.Converters
{
	/// <summary>
	/// A converter made of a chain of converters.
	/// </summary>
	public interface ISequenceValueConverter : IValueConverter
	{
		IEnumerable<IValueConverter> Sequence { get; set; }
	}
}
