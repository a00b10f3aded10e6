/*
 * Shows a Planner "send to" dialog whose logic lives in a PlannerSendToViewModel. Each constructor
 * creates the view model and initializes it with the client, and optionally a query, passing this
 * window as its dialog service. Init then subscribes to the model's close request, loads the XAML
 * and hands the model to the "ModelKeeper" resource and the DataContext.
 */
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Windows;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Interaction logic for PlannerSendToWindow.xaml
    /// </summary>
    public partial class PlannerSendToWindow : BaseWindow, IBaseSendToDialogService
    {
        public PlannerSendToWindow(IPlannerDataClient client) : base(client.Host.HostHWND)
        {
            PlannerSendToViewModel viewModel = new PlannerSendToViewModel();

            viewModel.Initialize(client, this);

            this.Init(viewModel);


		}  
        public PlannerSendToWindow(IPlannerDataClient client, PlannerQuery query) : base(client.Host.HostHWND)
        {
            PlannerSendToViewModel viewModel = new PlannerSendToViewModel();

            viewModel.Initialize(client, query, this);

            this.Init(viewModel);
        }
        public PlannerSendToViewModel ViewModel { get; private set; }

		/// <summary>
		/// Assigning DialogResult closes a window opened with ShowDialog, and ShowDialog then
		/// returns this value.
		/// </summary>
		private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
		{
			DialogResult = e.DialogResult;
		}

        public void ShowErrorMessage(string message, Exception e = null)
        {
            var window = new PlannerConfirmationWindow()
            {
                Owner = this,
                Title = Properties.Resources.PlannerName,
                Message = message,
                Details = e?.Message,
                CancelText = null,
                ConfirmText = Properties.Resources.OkCommand,
                ConfirmAppearence = Wpf.Ui.Controls.ControlAppearance.Caution
            };
			// Owner is set to this window, so the message box opens modally over this dialog.
			window.ShowDialog();
        }

        /// <summary>
        /// The "ModelKeeper" resource exists only after InitializeComponent loads the XAML, so the
        /// cast must come after that call.
        /// </summary>
        private void Init(PlannerSendToViewModel viewModel)
        {
			ViewModel = viewModel;
			ViewModel.RequestCloseDialog += this.OnRequestCloseWindow;
			InitializeComponent();
			((PlannerSendToViewModelKeeper)this.Resources["ModelKeeper"]).Model = this.ViewModel;
			this.DataContext = this.ViewModel;

		}
    }

    public class PlannerImportViewModelKeeper : ObservableViewModelKeeper<PlannerImportViewModel>
    {

    }
}
