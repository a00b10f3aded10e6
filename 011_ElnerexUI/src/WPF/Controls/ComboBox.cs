/*
 * A ComboBox that adds placeholder settings as dependency properties: the text, a brush for it
 * that defaults to a shared grey, and a HasPlaceholderText flag for bindings or triggers. The
 * text's change callback is the only code here that sets the flag. It keeps the flag equal to
 * whether the text is non-empty.
 */
using System.Windows;
using System.Windows.Media;

namespace Elnerex.UI.WPF.Controls
{
	public class ComboBox : System.Windows.Controls.ComboBox
	{
		/// <summary>
		/// One frozen-free brush instance is the registered default, so every ComboBox without its
		/// own colour shares this same object.
		/// </summary>
		private static readonly Brush DefaultPlaceholderTextColor = new SolidColorBrush(Color.FromRgb(102, 102, 102));

		/// <summary>
		/// The default is an empty string, so the callback does not run at construction and
		/// HasPlaceholderText starts false, which already matches. Setting "Pick one" makes it
		/// true, and setting null or "" back makes it false.
		/// </summary>
		public static readonly DependencyProperty PlaceholderTextProperty = DependencyProperty.Register("PlaceholderText", typeof(string), typeof(ComboBox), new UIPropertyMetadata(string.Empty, OnPlaceholderTextChanged));
		public static readonly DependencyProperty HasPlaceholderTextProperty = DependencyProperty.Register("HasPlaceholderText", typeof(bool), typeof(ComboBox), new UIPropertyMetadata(false));
		public static readonly DependencyProperty PlaceholderTextColorProperty = DependencyProperty.Register("PlaceholderTextColor", typeof(Brush), typeof(ComboBox), new UIPropertyMetadata(DefaultPlaceholderTextColor));

		[System.ComponentModel.Bindable(true)]
		public string PlaceholderText
		{
			get => (string) GetValue(PlaceholderTextProperty);
			set => SetValue(PlaceholderTextProperty, value);
		}

		[System.ComponentModel.Bindable(true)]
		public bool HasPlaceholderText
		{
			get => (bool) GetValue(HasPlaceholderTextProperty);
			// Private so callers change the flag only by changing PlaceholderText.
			private set => SetValue(HasPlaceholderTextProperty, value);
		}

		[System.ComponentModel.Bindable(true)]
		public Brush PlaceholderTextColor
		{
			get => (Brush) GetValue(PlaceholderTextColorProperty);
			set => SetValue(PlaceholderTextColorProperty, value);
		}

		private static void OnPlaceholderTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			(d as ComboBox).HasPlaceholderText = !string.IsNullOrEmpty((d as ComboBox).PlaceholderText);
		}
	}
}
