/*
 * Drives the invalid-license dialog. From the given ApplicationLicense it works out whether
 * upgrading or starting a trial is offered, and it closes the dialog with a true result once the
 * Jira cloud product license is found eligible. View Pricing opens the purchase page and starts
 * the dialog service's license update interval, with OnUpdateLicense as the callback. Start Trial
 * hands the trial request to ShowWaitTaskProgress and then runs the same check. ApplicationLicense
 * and DialogService are expected to be set before the commands run.
 */
using Elnerex.UI.WPF.Commands;
using System;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using Elnerex.Wildcat.RestClient.Properties;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraInvalidLicenseViewModel : JiraBaseWindowViewModel
    {
        #region Constants

        private const string c_purchaseUrl = "https://purchase.example/go/jiravp?prod=pc";

        #endregion

        #region Private members

        private IApplicationLicense m_license;

        private IInvalidLicenseDialogService m_dialogService;

        /// <summary>
        /// Set by View Pricing and never cleared; exposed read-only through IsViewPricingExecuted.
        /// </summary>
        private bool m_viewPricingExecuted;

        #endregion

        #region Ctor

        public JiraInvalidLicenseViewModel()
        {
            InitializeCommands();
        }

        #endregion

        #region Public properties

        public IApplicationLicense ApplicationLicense
        {
            get { return m_license; }
            set
            {
                if (m_license != value)
                {
                    m_license = value;
                    NotifyPropertyChanged(nameof(ApplicationLicense));
                }
            }
        }

        public bool AllowUpgradeLicense
        {
            // True for a cloud license that is not the enterprise edition, or for any trial
            // license.
            get { return ApplicationLicense != null && ((ApplicationLicense.IsCloud && !ApplicationLicense.IsCloudEnterpriseEdition) || ApplicationLicense.IsTrial); }
        }

        public bool AllowStartTrial
        {
            // Only an eligible, non-enterprise cloud license offers a trial.
            get { return ApplicationLicense != null && ApplicationLicense.IsEligibleForTrial && ApplicationLicense.IsCloud && !ApplicationLicense.IsCloudEnterpriseEdition; }
        }

        // Indicates that Order Pricing was executed
        internal bool IsViewPricingExecuted
        {
            get { return m_viewPricingExecuted; }
        }

        #endregion

        #region Internal public properties

        public IInvalidLicenseDialogService DialogService
        {
            get { return m_dialogService; }
            set
            {
                if (m_dialogService != value)
                {
                    m_dialogService = value;
                    NotifyPropertyChanged(nameof(DialogService));
                }
            }
        }

        #endregion

        #region Commands

        public ICommand ViewPricingCommand { get; private set; }

        public ICommand StartTrialCommand { get; private set; }

        #endregion

        #region Command handlers

        private void DoViewPricingCommand(object sender)
        {
            // Set before the license calls, so the flag holds even if one of them throws.
            m_viewPricingExecuted = true;
            ApplicationLicense?.ShowUpgradeLicense(c_purchaseUrl);
            DialogService?.StartLicenseUpdateInterval(OnUpdateLicense);
        }

        private async void DoStartTrialCommandAsync(object sender)
        {
            // Does nothing until both the license and the dialog service are supplied.
            if ((ApplicationLicense == null) || (DialogService == null))
            {
                return;
            }

            try
            {
                var task = ApplicationLicense.StartTrialLicenseAsync();
                DialogService.ShowWaitTaskProgress(task);
                // Wait blocks the calling thread until the request ends. A failed request surfaces
                // wrapped in an AggregateException and reaches the general catch, which shows the
                // error message.
                task.Wait();

                // Passing true also fetches the application's own cloud license alongside the Jira
                // one; interval callbacks pass false.
                CheckLicense(true);
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception)
            {
                // Show error message box
                await DialogService?.ShowErrorMessageAsync(Resources.ErrorJiraStartTrialFailed);
            }
        }

        #endregion

        #region Public methods

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // Changing ApplicationLicense also notifies the two flags derived from it.
            if (propertyName == nameof(ApplicationLicense))
            {
                NotifyPropertyChanged(nameof(AllowUpgradeLicense), nameof(AllowStartTrial));
            }
        }

        #endregion

        #region Internal event handlers

        void OnUpdateLicense(object sender, EventArgs e) => CheckLicense(false);

        #endregion

        #region Private methods

        private void InitializeCommands()
        {
            ViewPricingCommand = new RelayCommand(DoViewPricingCommand);
            StartTrialCommand = new RelayCommand(DoStartTrialCommandAsync);
        }

        /// <summary>
        /// Closes the dialog when the Jira product license is eligible; with no ApplicationLicense
        /// the check passes at once.
        /// </summary>
        private void CheckLicense(bool includeApplicationLicense)
        {
            bool validLicense = true;
            if (ApplicationLicense != null)
            {
                try
                {
                    // The application license is only awaited together with the Jira request and
                    // is never read; false puts an already completed empty result in its place.
                    var appLicenseTask = includeApplicationLicense
                        ? ApplicationLicense.GetCloudProductLicenseAsync()
                        : Task.FromResult(new System.Collections.Generic.Dictionary<string, CloudProductLicense>());
                    var jiraLicenseTask = ApplicationLicense.GetCloudProductLicenseAsync(JiraDataSourceType.LicenseProduct);

                    // Result below waits if needed and throws when the Jira request failed, which
                    // the catch turns into an invalid license.
                    DialogService.ShowWaitTaskProgress(Task.WhenAll(appLicenseTask, jiraLicenseTask));

                    CloudProductLicense jiraLicense;
                    // Valid only when the response has an entry for the Jira product and that
                    // entry is eligible; a missing entry counts as invalid.
                    validLicense = jiraLicenseTask.Result.TryGetValue(JiraDataSourceType.LicenseProduct, out jiraLicense) &&
                             jiraLicense.IsEligible;
                }
                catch (Exception)
                {
                    // Treat as invalid license
                    validLicense = false;
                }
            }

            // On an invalid license the dialog stays open and the update interval is not stopped.
            if (validLicense)
            {
                DialogService.StopLicenseUpdateInterval();
                RequestClose(true);
            }
        }

        #endregion
    }
}
