/*
 * Provides a progress indicator control whose only setting is a bindable Title, which reads back
 * Loading until a host sets another text; the constructor just loads the markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace Elnerex.UI.WPF.Controls
{
    /// <summary>
    /// Interaction logic for ProgressControl.xaml
    /// </summary>
    public partial class ProgressControl : UserControl
    {
        #region Default values
        public const string LoadingDefault = "Loading";
        #endregion

        #region Property definitions
        /// <summary>
        /// The registered name Title must match the wrapper below for XAML and bindings to find it.
        /// </summary>
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register("Title", typeof(string), 
            typeof(ProgressControl), new UIPropertyMetadata(LoadingDefault));
        #endregion

        #region Constructor
        public ProgressControl()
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
        #endregion
    }
}
