/*
 * Defines an information panel control with a title, a detail text and an image, each a bindable
 * dependency property whose default comes from a public constant. The wrappers only forward to
 * GetValue and SetValue, and the constructor only loads the markup, so all layout and display are
 * left to the XAML.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Elnerex.UI.WPF.Controls
{
    /// <summary>
    /// Interaction logic for InformationControl.xaml
    /// </summary>
    public partial class InformationControl : UserControl
    {
        #region Default values
        /// <summary>
        /// Title and Details default to the literal words Title and Details, so an unconfigured
        /// instance reads back those words rather than empty strings.
        /// </summary>
        public const string TitlePropertyDefault = "Title";
        public const string DetailsPropertyDefault = "Details";
        /// <summary>
        /// The image size defaults are 240 by 240, far larger than the 32 by 32 used by the group
        /// header, and apply until ImageWidth or ImageHeight is set.
        /// </summary>
        public const int ImageWidthPropertyDefault = 240;
        public const int ImageHeightPropertyDefault = 240;
        #endregion

        #region Property definitions
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register("Title", typeof(string),
            typeof(InformationControl), new UIPropertyMetadata(TitlePropertyDefault));
        public static readonly DependencyProperty DetailsProperty = DependencyProperty.Register("Details", typeof(string),
            typeof(InformationControl), new UIPropertyMetadata(DetailsPropertyDefault));
        /// <summary>
        /// ImageSource defaults to null, so no image is held until one is assigned or bound.
        /// </summary>
        public static readonly DependencyProperty ImageSourceProperty = DependencyProperty.Register("ImageSource", typeof(ImageSource),
           typeof(InformationControl), new UIPropertyMetadata(null));
        public static readonly DependencyProperty ImageWidthProperty = DependencyProperty.Register("ImageWidth", typeof(int),
           typeof(InformationControl), new UIPropertyMetadata(ImageWidthPropertyDefault));
        public static readonly DependencyProperty ImageHeightProperty = DependencyProperty.Register("ImageHeight", typeof(int),
           typeof(InformationControl), new UIPropertyMetadata(ImageHeightPropertyDefault));
        #endregion

        #region Constructor
        public InformationControl()
        {
            InitializeComponent();
        }
        #endregion

        #region Properties
        [System.ComponentModel.Bindable(true)]
        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public string Details
        {
            get { return (string)GetValue(DetailsProperty); }
            set { SetValue(DetailsProperty, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public ImageSource ImageSource
        {
            get { return (ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }

        /// <summary>
        /// ImageWidth and ImageHeight are int properties, so bound values must convert to whole
        /// numbers; a fractional size cannot be stored.
        /// </summary>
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
        #endregion
    }
}
