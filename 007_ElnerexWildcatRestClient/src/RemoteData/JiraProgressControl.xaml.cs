/*
 * Code-behind for a progress user control; it only loads its XAML content.
 */
using System.Windows.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Interaction logic for JiraProgressControl.xaml
    /// </summary>
    public partial class JiraProgressControl : UserControl
    {
        public JiraProgressControl()
        {
            InitializeComponent();
        }
    }
}
