using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;
using System;
using System.Collections.Specialized;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using Elnerex.IO.Utilities;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    /// <summary>
    /// The view model for the share invalid license dialog.
    /// </summary>
    public class ShareInvalidLicenseViewModel : ObservableModel, IDialogResultViewModel
    {
        private const string c_purchaseUrl = "https://www.vendor.example/go/filesvp";

        private IApplicationLicense m_license;
        private IInvalidLicenseDialogService m_dialogService;

        /// <summary>
        /// Initializes a new instance of the <see cref="ShareInvalidLicenseViewModel"/> class.
        /// </summary>
        public ShareInvalidLicenseViewModel()
        {
            InitializeCommands();
        }

        /// <inheritdoc/>
        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        /// <summary>
        /// The application license for which to show information.
        /// </summary>
        public IApplicationLicense ApplicationLicense
        {
            get
            {
                return m_license;
            }
            set
            {
                if (m_license != value)
                {
                    m_license = value;
                    NotifyPropertyChanged(nameof(ApplicationLicense));
                }
            }
        }

        /// <summary>
        /// Indicates if upgrading the license is allowed in the current application context.
        /// </summary>
        public bool AllowUpgradeLicense
        {
            get
            {
                // Can only upgrade the shared MM Cloud License or the temporary MM Cloud Trial License
                return ApplicationLicense != null &&
                    ((ApplicationLicense.IsCloud && !ApplicationLicense.IsCloudEnterpriseEdition) ||
                    ApplicationLicense.IsTrial);
            }
        }

        /// <summary>
        /// The dialog service used for providing the dialog behavior.
        /// </summary>
        public IInvalidLicenseDialogService DialogService
        {
            get
            {
                return m_dialogService;
            }
            set
            {
                if (m_dialogService != value)
                {
                    m_dialogService = value;
                    NotifyPropertyChanged(nameof(DialogService));
                }
            }
        }

        #region Commands

        /// <summary>
        /// Command that is triggered when the "Done" button is clicked.
        /// </summary>
        public ICommand DoneCommand { get; private set; }

        /// <summary>
        /// Command that is triggered when the "View Pricing" button is clicked.
        /// </summary>
        public ICommand ViewPricingCommand { get; private set; }

        private void DoDoneCommand(object sender)
        {
            // Close the dialog
            RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(true));
        }

        private void DoViewPricingCommand(object sender)
        {
            // Build the URL to open the pricing page. Query fields tell the landing site that the user
            // came in from the product and which major version is running.

            var queryPairs = new NameValueCollection
            {
                { "prod", "pc" },
                { "perplicver", Assembly.GetExecutingAssembly().GetName().Version.Major.ToString() }
            };

            // AddQuery appends the pairs to the base address, giving a query such as
            // "prod=pc&perplicver=21" when the running major version is 21.
            var uriPath = new UriBuilder(c_purchaseUrl).AddQuery(queryPairs);
            var urlPath = uriPath.Uri.AbsoluteUri;

            // Opens the pricing page first, then starts polling so the dialog can close on its own
            // once the licence becomes valid.
            ApplicationLicense?.ShowUpgradeLicense(urlPath);
            DialogService?.StartLicenseUpdateInterval(OnUpdateLicense);
        }

        #endregion

        #region Helper Methods
    
        /// <inheritdoc/>
        public override void NotifyPropertyChanged([CallerMemberName]string propertyName = null)
        {
            // The override re-enters itself for AllowUpgradeLicense; that name is not
            // "ApplicationLicense", so the recursion stops after one extra notification.
            base.NotifyPropertyChanged(propertyName);

            // AllowUpgradeLicense depends on the ApplicationLicense, so notify it whenever the license changes.
            if (propertyName == "ApplicationLicense")
            {
                NotifyPropertyChanged(nameof(AllowUpgradeLicense));
            }
        }

        /// <summary>
        /// Update the license to see if it is now valid, if so close the dialog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void OnUpdateLicense(object sender, EventArgs e)
        {
            // check the license for cloud stuff, no longer invalid
            var invalid = false;
            // With no licence, invalid stays false and the dialog closes on the first tick.
            if (ApplicationLicense != null)
            {
                try
                {
                    // Refreshes the licence from the cloud before its flags are read; any failure
                    // counts as still invalid and polling continues.
                    await ApplicationLicense.GetCloudProductLicenseAsync(string.Empty);
                    // Only a cloud licence that is not perpetual ends the wait.
                    invalid = !ApplicationLicense.IsCloud || ApplicationLicense.IsCloudPerpetual;
                }
                catch (Exception)
                {
                    invalid = true;
                }
            }
            if (!invalid)
            {
                // Polling is stopped before closing so the callback does not fire again against a
                // closed dialog.
                DialogService?.StopLicenseUpdateInterval();
                RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(true));
            }
        }

        private void InitializeCommands()
        {
            DoneCommand = new RelayCommand(DoDoneCommand);
            ViewPricingCommand = new RelayCommand(DoViewPricingCommand);
        }

        #endregion
    }
}
