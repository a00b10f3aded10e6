using Wpf.Ui.Controls;

namespace Elnerex.UI.WPF.Controls
{
	/// <summary>
	/// Interaction logic for BorderlessButton.xaml
	/// </summary>
	public partial class BorderlessButton : Button
	{
		/// <summary>
		/// Builds the button from its XAML definition.
		/// </summary>
		public BorderlessButton()
		{
			InitializeComponent();
		}
	}
}
