/*
 * Declares a header user control whose title, image, search box and action button are exposed as
 * dependency properties, so the control's markup and any host can bind to them. Each property has
 * a public default constant, a static registration that uses that constant as its metadata
 * default, and a CLR wrapper that only forwards to GetValue and SetValue. The class holds no other
 * state or logic, and the constructor only loads the markup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Wpf.Ui.Controls;

namespace Elnerex.UI.WPF.Controls
{
    /// <summary>
    /// Interaction logic for GroupHeaderControl.xaml
    /// </summary>
    public partial class GroupHeaderControl : UserControl
    {
        #region Default values
        /// <summary>
        /// These constants are the metadata defaults below, so they are what each property reads
        /// back until a style, binding or local value supplies another one.
        /// </summary>
        public const string TitlePropertyDefault = "Group Title";
        public const int ImageWidthPropertyDefault = 32;
        public const int ImageHeightPropertyDefault = 32;
        public const bool IsSearchVisiblePropertyDefault = false;
        public const bool IsSearchEnabledPropertyDefault = true;
        public const string SearchPropertyDefault = "";
        public const string SearchPlaceholderPropertyDefault = "";
        public const bool IsButtonVisibleDefault = false;
        public const bool IsButtonEnabledPropertyDefault = true;
        public const string ButtonTextPropertyDefault = "";
        /// <summary>
        /// The icon default is the Empty member of the Wpf.Ui SymbolRegular enum, not a real glyph.
        /// </summary>
        public const SymbolRegular ButtonIconPropertyDefault = SymbolRegular.Empty;
        #endregion

        #region Property definitions
        /// <summary>
        /// The name string passed to Register must match the wrapper property name, because XAML
        /// and bindings look the property up by its registered name rather than through the
        /// wrapper.
        /// </summary>
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register("Title", typeof(string), 
            typeof(GroupHeaderControl), new UIPropertyMetadata(TitlePropertyDefault));
        public static readonly DependencyProperty ImageSourceProperty = DependencyProperty.Register("ImageSource", typeof(ImageSource), 
           typeof(GroupHeaderControl), new UIPropertyMetadata(null));
        /// <summary>
        /// Registered as int, so SetValue rejects any other type with an exception: a double such
        /// as 32.0 set in code fails, while XAML converts the text 32 to an int.
        /// </summary>
        public static readonly DependencyProperty ImageWidthProperty = DependencyProperty.Register("ImageWidth", typeof(int), 
           typeof(GroupHeaderControl), new UIPropertyMetadata(ImageWidthPropertyDefault));
        public static readonly DependencyProperty ImageHeightProperty = DependencyProperty.Register("ImageHeight", typeof(int), 
           typeof(GroupHeaderControl), new UIPropertyMetadata(ImageHeightPropertyDefault));
        public static readonly DependencyProperty IsSearchVisibleProperty = DependencyProperty.Register("IsSearchVisible", typeof(bool),
           typeof(GroupHeaderControl), new UIPropertyMetadata(IsSearchVisiblePropertyDefault));
        public static readonly DependencyProperty IsSearchEnabledProperty = DependencyProperty.Register("IsSearchEnabled", typeof(bool),
           typeof(GroupHeaderControl), new UIPropertyMetadata(IsSearchEnabledPropertyDefault));
        public static readonly DependencyProperty SearchProperty = DependencyProperty.Register("Search", typeof(string),
           typeof(GroupHeaderControl), new UIPropertyMetadata(SearchPropertyDefault));
        /// <summary>
        /// The registered name and its wrapper are both spelled SearchPaceholder, so markup and
        /// bindings must use that exact spelling to reach this property.
        /// </summary>
        public static readonly DependencyProperty SearchPaceholderProperty = DependencyProperty.Register("SearchPaceholder", typeof(string),
           typeof(GroupHeaderControl), new UIPropertyMetadata(SearchPlaceholderPropertyDefault));
        public static readonly DependencyProperty IsButtonVisibleProperty = DependencyProperty.Register("IsButtonVisible", typeof(bool),
           typeof(GroupHeaderControl), new UIPropertyMetadata(IsButtonVisibleDefault));
        public static readonly DependencyProperty IsButtonEnabledProperty = DependencyProperty.Register("IsButtonEnabled", typeof(bool),
           typeof(GroupHeaderControl), new UIPropertyMetadata(IsButtonEnabledPropertyDefault));
        public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register("ButtonText", typeof(string),
           typeof(GroupHeaderControl), new UIPropertyMetadata(ButtonTextPropertyDefault));
        public static readonly DependencyProperty ButtonIconProperty = DependencyProperty.Register("ButtonIcon", typeof(SymbolRegular),
           typeof(GroupHeaderControl), new UIPropertyMetadata(ButtonIconPropertyDefault));
        /// <summary>
        /// ButtonCommand defaults to null, so no command is attached until a host sets one.
        /// </summary>
        public static readonly DependencyProperty ButtonCommandProperty = DependencyProperty.Register("ButtonCommand", typeof(ICommand),
           typeof(GroupHeaderControl), new UIPropertyMetadata(null));
        #endregion

        #region Constructor
        /// <summary>
        /// InitializeComponent loads the compiled markup and wires its named elements; nothing in
        /// the control can reach those elements before it runs.
        /// </summary>
        public GroupHeaderControl()
        {
            InitializeComponent();
        }
        #endregion

        #region Properties
        /// <summary>
        /// Bindable(true) only marks the property for design tools. WPF bindings and styles call
        /// SetValue directly and skip these wrappers, so logic added to a setter would not run for
        /// bound values; a property-changed callback in the metadata is the place for that.
        /// </summary>
        [System.ComponentModel.Bindable(true)]
        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public bool IsSearchVisible
        {
            get { return (bool)GetValue(IsSearchVisibleProperty); }
            set { SetValue(IsSearchVisibleProperty,value); }
        }

        [System.ComponentModel.Bindable(true)]
        public bool IsSearchEnabled
        {
            get { return (bool)GetValue(IsSearchEnabledProperty); }
            set { SetValue(IsSearchEnabledProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public string Search
        {
            // Search starts as the empty string from its default rather than null, so readers need
            // no null check unless a null is set or bound in.
            get { return (string)GetValue(SearchProperty); }
            set { SetValue(SearchProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public string SearchPaceholder
        {
            get { return (string)GetValue(SearchPaceholderProperty); }
            set { SetValue(SearchPaceholderProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public ImageSource ImageSource
        {
            // ImageSource is the only reference-typed image property and defaults to null, so no
            // image is held until one is assigned.
            get { return (ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public int ImageWidth
        {
            get { return (int)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public int ImageHeight
        {
            get { return (int)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public bool IsButtonVisible
        {
            get { return (bool)GetValue(IsButtonVisibleProperty); }
            set { SetValue(IsButtonVisibleProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public bool IsButtonEnabled
        {
            get { return (bool)GetValue(IsButtonEnabledProperty); }
            set { SetValue(IsButtonEnabledProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public string ButtonText
        {
            get { return (string)GetValue(ButtonTextProperty); }
            set { SetValue(ButtonTextProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public SymbolRegular ButtonIcon
        {
            // The cast back to SymbolRegular holds because the property is registered with that
            // type, so GetValue returns an enum value here.
            get { return (SymbolRegular)GetValue(ButtonIconProperty); }
            set { SetValue(ButtonIconProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public ICommand ButtonCommand
        {
            get { return (ICommand)GetValue(ButtonCommandProperty); }
            set { SetValue(ButtonCommandProperty, value); }
        }
        #endregion
    }
}
