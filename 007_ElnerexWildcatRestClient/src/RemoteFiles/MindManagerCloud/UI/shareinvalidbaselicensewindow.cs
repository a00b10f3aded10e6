/*
 * Base WPF window for the license dialogs shown when sharing is refused, with standard and
 * enterprise variants that differ only in the markup they load. The base constructor attaches to
 * the host's native window and lets the subclass load its markup through InitializeWindow. It then
 * wires the view model from resources to this window as dialog service, to the host license and to
 * a close request that sets DialogResult. A dispatcher timer, started with a caller's handler,
 * ticks every 90 seconds until it is stopped or the window closes.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.Wildcat.RestClient.Utils;
using Window = System.Windows.Window;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    public abstract class ShareInvalidBaseLicenseWindow : Window, IInvalidLicenseDialogService
    {
        private WindowInteropHelper WindowInterop { get; set; }
        private ShareInvalidLicenseViewModel ViewModel => (ShareInvalidLicenseViewModel)Resources["ViewModel"];

        private DispatcherTimer LicenseUpdateTimer { get; set; }
        /// <summary>
        /// The handler first runs 90 seconds after start, not at once.
        /// </summary>
        private TimeSpan LicenseUpdateTimerInterval => TimeSpan.FromSeconds(90.0);

        static ShareInvalidBaseLicenseWindow()
        {
            UIUtilities.InitializeWpfUi();
        }

        public ShareInvalidBaseLicenseWindow(IApplicationHost host)
        {
            WindowInterop = new WindowInteropHelper(this);

            if (host.HostHWND != IntPtr.Zero)
            {
                WindowInterop.Owner = host.HostHWND;
                Appearence.CenterInOwner(this, host.HostHWND);
            }

            // InitializeWindow runs before the subclass constructor body, and the view model
            // lookup below depends on the resources it loads.
            InitializeWindow();

            ViewModel.DialogService = this;
            ViewModel.ApplicationLicense = host.License;
            ViewModel.RequestCloseDialog += OnRequestClodeWindow;
            Closed += OnClosed;
        }

        public void StartLicenseUpdateInterval(EventHandler updateHandler)
        {
            // Stopping first keeps at most one timer running; a second call replaces the first
            // timer and its handler.
            StopLicenseUpdateInterval();

            LicenseUpdateTimer = new DispatcherTimer()
            {
                Interval = LicenseUpdateTimerInterval
            };

            LicenseUpdateTimer.Tick += updateHandler;
            LicenseUpdateTimer.Start();
        }

        public void StopLicenseUpdateInterval()
        {
            if (LicenseUpdateTimer is not null)
            {
                LicenseUpdateTimer.Stop();
                // Clearing the reference makes repeated stops do nothing.
                LicenseUpdateTimer = null;
            }
        }

        public abstract void InitializeWindow();

        /// <summary>
        /// Closes the modal window with the result the view model supplies.
        /// </summary>
        private void OnRequestClodeWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }

        /// <summary>
        /// Stops the timer so ticks do not continue for a closed dialog.
        /// </summary>
        private void OnClosed(object sender, EventArgs e)
        {
            StopLicenseUpdateInterval();
        }
    }

    public partial class ShareInvalidStandardLicenseWindow : ShareInvalidBaseLicenseWindow
    {
        public ShareInvalidStandardLicenseWindow(IApplicationHost host) : base(host)
        {
        }
        /// <summary>
        /// Loads the standard variant's markup; called from the base constructor.
        /// </summary>
        public override void InitializeWindow()
        {
            InitializeComponent();
        }
    }

    public partial class ShareInvalidEnterpriseLicenseWindow : ShareInvalidBaseLicenseWindow
    {
        public ShareInvalidEnterpriseLicenseWindow(IApplicationHost host) : base(host)
        {
        }
        /// <summary>
        /// Loads the enterprise variant's markup; called from the base constructor.
        /// </summary>
        public override void InitializeWindow()
        {
            InitializeComponent();
        }
    }
}
