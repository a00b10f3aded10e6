using System;
using System.Windows;

using Elnerex.UI.WPF.ViewModels;
using Elnerex.UI.WPF.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Interaction logic for TodoSendToWindow.xaml
    /// </summary>
    public partial class TodoSendToWindow : BaseWindow, IBaseSendToDialogService
    {
        public TodoSendToWindow(ITodoDataClient client)
            : base (client.Host.HostHWND)
        {
            var viewModel = new TodoSendToViewModel();
            viewModel.Initialize(client, this);

            Init(viewModel);
        }

        public TodoSendToWindow(ITodoDataClient client, TodoQuery query) 
            : base (client.Host.HostHWND)
        {
            var viewModel = new TodoSendToViewModel();
            viewModel.Initialize(client, query, this);

            Init(viewModel);
        }

        public TodoSendToViewModel ViewModel { get; private set; }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            // In WPF, setting DialogResult on a window shown with ShowDialog closes it with that
            // result.
            DialogResult = e.DialogResult;
        }

        public void ShowErrorMessage(string message, Exception e = null)
        {
            // The error dialog has no cancel text and only an OK confirm button; the exception's
            // message fills the details.
            var window = new TodoConfirmationWindow()
            {
                Owner = this,
                Title = Properties.Resources.TodoName,
                Message = message,
                Details = e?.Message,
                CancelText = null,
                ConfirmText = Properties.Resources.OkCommand,
                ConfirmAppearence = Wpf.Ui.Controls.ControlAppearance.Caution,
            };

            window.ShowDialog();
        }

        private void Init(TodoSendToViewModel viewModel)
        {
            ViewModel = viewModel;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;

            // InitializeComponent must run before the lookup below, because the "ModelKeeper"
            // resource is created from the XAML.
            InitializeComponent();

            ((TodoSendToViewModelKeeper)Resources["ModelKeeper"]).Model = ViewModel;
            DataContext = ViewModel;
        }
    }
}
