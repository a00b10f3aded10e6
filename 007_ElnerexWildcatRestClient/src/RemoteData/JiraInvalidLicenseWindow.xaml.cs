/*
 * Paywall window that acts as the view model's dialog service. It supplies the licence, a
 * repeating timer the model starts to poll the licence, a modal wait while a task runs, and error
 * messages. The timer is stopped when the window closes, and the model's close request sets
 * DialogResult.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Threading;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// The paywall: Jira needs a licence; offers the pricing page or a trial and closes with true
    /// once the licence checks as eligible.
    /// </summary>
    public partial class JiraInvalidLicenseWindow : BaseWindow, IInvalidLicenseDialogService
    {
        /// <summary>
        /// Poll period of the licence check: every five seconds.
        /// </summary>
        private static readonly TimeSpan c_licenseUpdateInterval = TimeSpan.FromSeconds(5);

        private DispatcherTimer m_licenseTimer;

        public JiraInvalidLicenseWindow(IApplicationLicense license, nint hostHwnd) : base(hostHwnd)
        {
            InitializeComponent();
            Title = Strings.JiraSubscriptionRequiredTitle;
            TitleText.Text = Strings.JiraSubscriptionRequiredTitle;
            DetailsText.Text = Strings.JiraSubscriptionRequiredText;
            ViewPricingButton.Content = Strings.JiraViewPricingCommand;
            StartTrialButton.Content = Strings.JiraStartTrial;
            CancelButton.Content = Strings.CancelCommand;

            ViewModel.DialogService = this;
            ViewModel.ApplicationLicense = license;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            // Stops polling once the window is closed, whatever closed it.
            Closed += (s, e) => StopLicenseUpdateInterval();
        }

        public JiraInvalidLicenseViewModel ViewModel => (JiraInvalidLicenseViewModel)Resources["ViewModel"];

        public void StartLicenseUpdateInterval(EventHandler updateHandler)
        {
            // Stops any running timer first, so at most one timer polls.
            StopLicenseUpdateInterval();
            // This DispatcherTimer constructor starts the timer at once and calls updateHandler on
            // the window's dispatcher after every interval.
            m_licenseTimer = new DispatcherTimer(c_licenseUpdateInterval, DispatcherPriority.Normal, updateHandler, Dispatcher);
        }

        public void StopLicenseUpdateInterval()
        {
            m_licenseTimer?.Stop();
            m_licenseTimer = null;
        }

        public void ShowWaitTaskProgress(Task task)
        {
            // A task that is already complete shows no progress window; otherwise ShowDialog
            // blocks until the progress window closes.
            if (!task.IsCompleted)
            {
                var progress = new ProgressWindow(WindowInterop.Handle) { Job = () => task, ProgressMessage = Strings.WaitLabel };
                progress.ShowDialog();
            }
        }

        public Task ShowErrorMessageAsync(string message, Exception e = null)
        {
            return JiraUIUtilities.ShowErrorMessageAsync(this, message, e);
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }
    }
}
