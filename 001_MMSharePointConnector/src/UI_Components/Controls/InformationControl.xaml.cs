/*
 * Supplies the bindable properties of a reusable information panel: title and details text, a link
 * caption, an optional command, and an image with its size and font sizes. Each property is a WPF
 * dependency property, so the panel's markup and its users can bind and style them. HasCommand is
 * read-only from outside and is kept in step with Command by a change callback, so the markup can
 * bind to a plain bool.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace MMSharePointConnector.UI_Components.Controls
{
    /// <summary>
    /// Interaction logic for InformationControl.xaml
    /// </summary>
    public partial class InformationControl : UserControl
    {
        #region Constructors

        /// <summary>
        /// Loads the control's XAML-defined content.
        /// </summary>
        public InformationControl()
        {
            InitializeComponent();
        }

        #endregion

        #region Properties

        #region Title

        /// <summary>
        /// Registered without metadata, so Title defaults to null until set or bound.
        /// </summary>
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register(
                "Title",
                typeof(string),
                typeof(InformationControl));

        /// <summary>
        /// Bindable and settable; storage goes through the dependency property, so bindings and
        /// styles take part in its value.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        #endregion

        #region Details

        /// <summary>
        /// Registered without metadata, so Details also defaults to null.
        /// </summary>
        public static readonly DependencyProperty DetailsProperty =
            DependencyProperty.Register(
                "Details",
                typeof(string),
                typeof(InformationControl));

        [System.ComponentModel.Bindable(true)]
        public string Details
        {
            get { return (string)GetValue(DetailsProperty); }
            set { SetValue(DetailsProperty, value); }
        }

        #endregion

        #region LinkTitle

        /// <summary>
        /// Registered without metadata; defaults to null until set or bound.
        /// </summary>
        public static readonly DependencyProperty LinkTitleProperty =
            DependencyProperty.Register(
                "LinkTitle",
                typeof(string),
                typeof(InformationControl));

        [System.ComponentModel.Bindable(true)]
        public string LinkTitle
        {
            get { return (string)GetValue(LinkTitleProperty); }
            set { SetValue(LinkTitleProperty, value); }
        }

        #endregion

        #region HasCommand

        /// <summary>
        /// Defaults to false, which matches the default null Command.
        /// </summary>
        public static readonly DependencyProperty HasCommandProperty =
            DependencyProperty.Register(
                "HasCommand",
                typeof(bool),
                typeof(InformationControl),
                new UIPropertyMetadata(false));

        /// <summary>
        /// Marked one-way bindable because the setter is private: only the Command change callback
        /// writes it.
        /// </summary>
        [System.ComponentModel.Bindable(true, System.ComponentModel.BindingDirection.OneWay)]
        public bool HasCommand
        {
            get { return (bool)GetValue(HasCommandProperty); }
            private set { SetValue(HasCommandProperty, value); }
        }

        #endregion

        #region Command

        /// <summary>
        /// OnCommandPropertyChanged runs on every change of Command and updates HasCommand.
        /// </summary>
        public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register(
                "Command",
                typeof(ICommand),
                typeof(InformationControl),
                new UIPropertyMetadata(null, OnCommandPropertyChanged));

        /// <summary>
        /// Assigning null or a command switches HasCommand through the callback.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        #endregion

        #region ImageSource

        /// <summary>
        /// Defaults to null, meaning no image source until set or bound.
        /// </summary>
        public static readonly DependencyProperty ImageSourceProperty =
            DependencyProperty.Register(
                "ImageSource",
                typeof(ImageSource),
                typeof(InformationControl),
                new UIPropertyMetadata(null));

        [System.ComponentModel.Bindable(true)]
        public ImageSource ImageSource
        {
            get { return (ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }

        #endregion

        #region ImageWidth

        /// <summary>
        /// Default width of 240 used when ImageWidth isn't set; it is stored as an int, not the
        /// double WPF uses for sizes.
        /// </summary>
        public const int ImageWidthPropertyDefault = 240;
        public static readonly DependencyProperty ImageWidthProperty =
            DependencyProperty.Register(
                "ImageWidth",
                typeof(int),
                typeof(InformationControl),
                new UIPropertyMetadata(ImageWidthPropertyDefault));

        /// <summary>
        /// Plain int property backed by ImageWidthProperty, defaulting to 240.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public int ImageWidth
        {
            get { return (int)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }

        #endregion

        #region ImageHeight

        /// <summary>
        /// Default height of 240 used when ImageHeight isn't set, also an int.
        /// </summary>
        public const int ImageHeightPropertyDefault = 240;
        public static readonly DependencyProperty ImageHeightProperty =
            DependencyProperty.Register(
                "ImageHeight",
                typeof(int),
                typeof(InformationControl),
                new UIPropertyMetadata(ImageHeightPropertyDefault));

        /// <summary>
        /// Plain int property backed by ImageHeightProperty, defaulting to 240.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public int ImageHeight
        {
            get { return (int)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }

        #endregion

        #region TitleFontSize

        /// <summary>
        /// Default title font size of 14 used when TitleFontSize isn't set.
        /// </summary>
        public const int TitleFontSizePropertyDefault = 14;
        public static readonly DependencyProperty TitleFontSizeProperty =
            DependencyProperty.Register(
                "TitleFontSize",
                typeof(int),
                typeof(InformationControl),
                new UIPropertyMetadata(TitleFontSizePropertyDefault));

        /// <summary>
        /// Plain int property backed by TitleFontSizeProperty, defaulting to 14.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public int TitleFontSize
        {
            get { return (int)GetValue(TitleFontSizeProperty); }
            set { SetValue(TitleFontSizeProperty, value); }
        }

        #endregion

        #region DetailsFontSize

        /// <summary>
        /// Default details font size of 12 used when DetailsFontSize isn't set.
        /// </summary>
        public const int DetailsFontSizePropertyDefault = 12;
        public static readonly DependencyProperty DetailsFontSizeProperty =
            DependencyProperty.Register(
                "DetailsFontSize",
                typeof(int),
                typeof(InformationControl),
                new UIPropertyMetadata(DetailsFontSizePropertyDefault));

        /// <summary>
        /// Plain int property backed by DetailsFontSizeProperty, defaulting to 12.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public int DetailsFontSize
        {
            get { return (int)GetValue(DetailsFontSizeProperty); }
            set { SetValue(DetailsFontSizeProperty, value); }
        }

        #endregion

        #endregion

        #region Private Methods

        /// <summary>
        /// Runs only for this control's Command property. It reads the new value through the
        /// property and sets HasCommand to true when a command is present and false when it is
        /// cleared.
        /// </summary>
        private static void OnCommandPropertyChanged(
            DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            (d as InformationControl).HasCommand = (d as InformationControl).Command != null;
        }

        #endregion

    }
}
