/*
 * Code-behind for a dialog that passes a Jira client to its XAML-declared view model and sets its
 * dialog result when the view model asks to close.
 */
using System.Windows.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Interaction logic for JiraSiteRenameWindow.xaml
    /// </summary>
    public partial class JiraSiteRenameWindow : Elnerex.UI.WPF.Controls.BaseWindow
    {
        public JiraSiteRenameWindow(JiraDataClient client)
        {
            InitializeComponent();

            // ViewModel reads the XAML resources, so this must follow InitializeComponent.
            ViewModel.JiraClient = client;
            ViewModel.RequestCloseDialog += OnRequestClodeWindow;
        }

        public JiraSiteRenameViewModel ViewModel => (JiraSiteRenameViewModel)Resources["ViewModel"];

        private void OnRequestClodeWindow(object sender, UI.WPF.ViewModels.RequestCloseDialogEventArgs e)
        {
            // On a window opened with ShowDialog, setting DialogResult closes it and returns this
            // value to the caller.
            DialogResult = e.DialogResult;
        }
    }
}
