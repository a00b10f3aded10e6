// Stand-in for the WPF-UI control library (Wpf.Ui, xmlns http://schemas.lepo.co/wpfui/2022/xaml):
// the controls that the add-ins' XAML and code use, as thin subclasses of WPF's own controls.
using System.Globalization;
using System.Windows;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")]
[assembly: XmlnsPrefix("http://schemas.lepo.co/wpfui/2022/xaml", "ui")]

namespace Wpf.Ui.Controls
{
    /// <summary>Colour scheme of a button.</summary>
    public enum ControlAppearance { Primary, Secondary, Info, Dark, Light, Danger, Success, Caution, Transparent }

    /// <summary>Icons of the regular symbol font; the add-ins use none but the empty one.</summary>
    public enum SymbolRegular { Empty = 0 }

    public enum WindowBackdropType { None, Auto, Mica, Acrylic, Tabbed }

    /// <summary>A button with an appearance and an icon.</summary>
    public class Button : System.Windows.Controls.Button
    {
        public static readonly DependencyProperty AppearanceProperty = DependencyProperty.Register(nameof(Appearance),
            typeof(ControlAppearance), typeof(Button), new PropertyMetadata(ControlAppearance.Primary));
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register(nameof(Icon),
            typeof(object), typeof(Button), new PropertyMetadata(null));

        public ControlAppearance Appearance
        {
            get => (ControlAppearance)GetValue(AppearanceProperty);
            set => SetValue(AppearanceProperty, value);
        }

        public object Icon
        {
            get => GetValue(IconProperty);
            set => SetValue(IconProperty, value);
        }
    }

    /// <summary>A text box with a placeholder text (held for bindings; WPF's own template does not draw it).</summary>
    public class TextBox : System.Windows.Controls.TextBox
    {
        public static readonly DependencyProperty PlaceholderTextProperty = DependencyProperty.Register(nameof(PlaceholderText),
            typeof(string), typeof(TextBox), new PropertyMetadata(string.Empty));

        public string PlaceholderText
        {
            get => (string)GetValue(PlaceholderTextProperty);
            set => SetValue(PlaceholderTextProperty, value);
        }
    }

    public class DataGrid : System.Windows.Controls.DataGrid { }

    public class Grid : System.Windows.Controls.Grid { }

    /// <summary>Turns numbers into the text a <see cref="NumberBox"/> shows.</summary>
    public interface INumberFormatter
    {
        string FormatInt(int? value);
    }

    internal class NumberFormatter : INumberFormatter
    {
        public string FormatInt(int? value) => value?.ToString(CultureInfo.CurrentCulture) ?? string.Empty;
    }

    /// <summary>A text box holding a number: Value and Text follow each other.</summary>
    public class NumberBox : System.Windows.Controls.TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value),
            typeof(double?), typeof(NumberBox),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged));

        public double? Value
        {
            get => (double?)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        public INumberFormatter NumberFormatter { get; set; } = new NumberFormatter();

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = (NumberBox)d;
            var value = (double?)e.NewValue;
            box.Text = value.HasValue ? value.Value.ToString(CultureInfo.CurrentCulture) : string.Empty;
        }

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            Value = double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, out var v) ? v : (double?)null;
            base.OnLostFocus(e);
        }
    }
}
