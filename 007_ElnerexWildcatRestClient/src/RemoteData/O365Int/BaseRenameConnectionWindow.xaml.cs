/*
 * Runs the dialog that renames a connection. The constructor hands the client to the view model
 * held in the window's resources and listens for its close request. When an image is given, it is
 * shown at 60 by 60 with margins.
 */
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using System.Windows;
using System.Windows.Media;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Renames a connection: the view model sets the client's name and closes the dialog.
    /// </summary>
    public partial class BaseRenameConnectionWindow : BaseWindow
    {
        public BaseRenameConnectionWindow(IBaseDataClientBase client, ImageSource clientImageSource = null)
        {
            InitializeComponent();

            // ViewModel reads the "ViewModel" resource, which exists only after
            // InitializeComponent has loaded the XAML.
            ViewModel.Client = client;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;

            if (clientImageSource != null)
            {
                ViewModel.ClientImageSource.Source = clientImageSource;
                ViewModel.ClientImageSource.Height = 60;
                ViewModel.ClientImageSource.Width = 60;
                ViewModel.ClientImageSource.Marging = new Thickness(10, 20, 10, 3);
            }
        }

        public BaseRenameConnectionViewModel ViewModel => (BaseRenameConnectionViewModel)Resources["ViewModel"];

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            // Setting DialogResult on a window opened with ShowDialog closes it, and ShowDialog
            // then returns this value.
            DialogResult = e.DialogResult;
        }
    }
}
