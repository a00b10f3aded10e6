/*
 * Code-behind for a header control whose appearance is driven only by bindable dependency
 * properties: a title, an optional search box, an image with a size, and an optional command
 * button. Each CLR property forwards to GetValue/SetValue on its registered dependency property,
 * so values from markup, styles or bindings all land in the same store. No registration has a
 * change callback or coercion, so nothing in this class reacts when a value changes. Defaults come
 * from the public constants beside each registration.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Wpf.Ui.Common;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public partial class JiraGroupHeaderControl : UserControl
	{
		[System.ComponentModel.Bindable(true)]
		public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }
		public const string TitlePropertyDefault = "Group Title";
		/// <summary>
		/// TitlePropertyDefault is the metadata default, so an unbound Title reads that placeholder
		/// text rather than null or an empty string.
		/// </summary>
		public static readonly DependencyProperty TitleProperty = DependencyProperty.Register(
            nameof(Title),
            typeof(string),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(TitlePropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public bool IsSearchVisible
        {
            get { return (bool)GetValue(IsSearchVisibleProperty); }
            set { SetValue(IsSearchVisibleProperty, value); }
        }
		public const bool IsSearchVisiblePropertyDefault = false;
		/// <summary>
		/// IsSearchVisible starts false while IsSearchEnabled starts true, so a host turning search
		/// on normally sets only IsSearchVisible.
		/// </summary>
		public static readonly DependencyProperty IsSearchVisibleProperty = DependencyProperty.Register(
            nameof(IsSearchVisible),
            typeof(bool),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(IsSearchVisiblePropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public bool IsSearchEnabled
        {
            get { return (bool)GetValue(IsSearchEnabledProperty); }
            set { SetValue(IsSearchEnabledProperty, value); }
        }
		public const bool IsSearchEnabledPropertyDefault = true;
		public static readonly DependencyProperty IsSearchEnabledProperty = DependencyProperty.Register(
            nameof(IsSearchEnabled),
            typeof(bool),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(IsSearchEnabledPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public string Search
        {
            get { return (string)GetValue(SearchProperty); }
            set { SetValue(SearchProperty, value); }
        }
		public const string SearchPropertyDefault = "";
		/// <summary>
		/// Search defaults to an empty string, so bindings reading it see "" rather than null until
		/// something explicitly assigns null.
		/// </summary>
		public static readonly DependencyProperty SearchProperty = DependencyProperty.Register(
            nameof(Search),
            typeof(string),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(SearchPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public string SearchPaceholder
        {
			get { return (string)GetValue(SearchPaceholderProperty); }
			set { SetValue(SearchPaceholderProperty, value); }
        }
		public const string SearchPlaceholderPropertyDefault = "";
		public static readonly DependencyProperty SearchPaceholderProperty = DependencyProperty.Register(
            nameof(SearchPaceholder),
            typeof(string),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(SearchPlaceholderPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public ImageSource ImageSource
        {
            get { return (ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }
		/// <summary>
		/// No default constant: null metadata means ImageSource stays empty until one is set or
		/// bound.
		/// </summary>
		public static readonly DependencyProperty ImageSourceProperty = DependencyProperty.Register(
            nameof(ImageSource),
            typeof(ImageSource),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(null));

		[System.ComponentModel.Bindable(true)]
		public int ImageWidth
        {
            get { return (int)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }
		public const int ImageWidthPropertyDefault = 32;
		/// <summary>
		/// Width and height are registered as int with 32 each, so the image slot defaults to 32 by
		/// 32; calling SetValue directly with a non-int value throws, because the registered type
		/// is checked.
		/// </summary>
		public static readonly DependencyProperty ImageWidthProperty = DependencyProperty.Register(
            nameof(ImageWidth),
            typeof(int),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(ImageWidthPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public int ImageHeight
        {
            get { return (int)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }
		public const int ImageHeightPropertyDefault = 32;
		public static readonly DependencyProperty ImageHeightProperty = DependencyProperty.Register(
            nameof(ImageHeight),
            typeof(int),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(ImageHeightPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public bool IsButtonVisible
        {
            get { return (bool)GetValue(IsButtonVisibleProperty); }
            set { SetValue(IsButtonVisibleProperty, value); }
        }
		public const bool IsButtonVisibleDefault = false;
		/// <summary>
		/// The button pair mirrors the search pair: hidden by default but enabled, so a host
		/// usually sets only IsButtonVisible.
		/// </summary>
		public static readonly DependencyProperty IsButtonVisibleProperty = DependencyProperty.Register(
            nameof(IsButtonVisible),
            typeof(bool),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(IsButtonVisibleDefault));

		[System.ComponentModel.Bindable(true)]
		public bool IsButtonEnabled
        {
			get { return (bool)GetValue(IsButtonEnabledProperty); }
			set { SetValue(IsButtonEnabledProperty, value); }
        }
		public const bool IsButtonEnabledPropertyDefault = true;
		public static readonly DependencyProperty IsButtonEnabledProperty = DependencyProperty.Register(
            nameof(IsButtonEnabled),
            typeof(bool),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(IsButtonEnabledPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public string ButtonText
        {
            get { return (string)GetValue(ButtonTextProperty); }
            set { SetValue(ButtonTextProperty, value); }
        }
		public const string ButtonTextPropertyDefault = "";
		public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register(
            nameof(ButtonText),
            typeof(string),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(ButtonTextPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public SymbolRegular ButtonIcon
        {
            get { return (SymbolRegular)GetValue(ButtonIconProperty); }
            set { SetValue(ButtonIconProperty, value); }
        }
		public const SymbolRegular ButtonIconPropertyDefault = SymbolRegular.Empty;
		/// <summary>
		/// SymbolRegular.Empty is the icon default, so a button given only ButtonText carries no
		/// icon value.
		/// </summary>
		public static readonly DependencyProperty ButtonIconProperty = DependencyProperty.Register(
            nameof(ButtonIcon),
            typeof(SymbolRegular),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(ButtonIconPropertyDefault));

		[System.ComponentModel.Bindable(true)]
		public ICommand ButtonCommand
        {
            get { return (ICommand)GetValue(ButtonCommandProperty); }
            set { SetValue(ButtonCommandProperty, value); }
        }
		/// <summary>
		/// Defaults to null, and nothing in this class invokes it, so executing the command is left
		/// to whatever binds to it.
		/// </summary>
		public static readonly DependencyProperty ButtonCommandProperty = DependencyProperty.Register(
            nameof(ButtonCommand),
            typeof(ICommand),
            typeof(JiraGroupHeaderControl),
            new UIPropertyMetadata(null));

		/// <summary>
		/// Loads the XAML markup; the registered defaults already apply, because they live in
		/// static metadata.
		/// </summary>
		public JiraGroupHeaderControl()
        {
            InitializeComponent();
        }
	}
}
