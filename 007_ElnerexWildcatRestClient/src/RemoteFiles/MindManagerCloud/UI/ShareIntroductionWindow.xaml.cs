using System;
using System.Windows;
using System.Windows.Interop;
using Elnerex.UI.WPF;
using Elnerex.Wildcat.RestClient.Utils;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    /// <summary>
    /// Interaction logic for ShareIntroductionWindow.xaml
    /// </summary>
    public partial class ShareIntroductionWindow : Window
    {

        private WindowInteropHelper WindowInterop { get; set; }
        private ShareIntroductionViewModel ViewModel => (ShareIntroductionViewModel)Resources["ViewModel"];

        /// <summary>
        /// Runs once per type, before any instance builds its XAML.
        /// </summary>
        static ShareIntroductionWindow()
        {
            // WPF UI fails to load properly with base membership
            UIUtilities.InitializeWpfUi();
        }
    
        public ShareIntroductionWindow(ShareIntroductionResult result, IntPtr parentHwnd = default)
        {
            // The interop helper is created before InitializeComponent so the owner handle can be
            // set while the window has no handle of its own yet.
            WindowInterop = new WindowInteropHelper(this);

            // Owner window not required - if a parent window is given, use it as the owner
            // and center the dialog on it.
            if (parentHwnd != IntPtr.Zero)
            {
                WindowInterop.Owner = parentHwnd;
                Appearence.CenterInOwner(this, parentHwnd);
            }

            InitializeComponent();

            // The view model comes from the XAML resources, so it exists only after
            // InitializeComponent; assigning the data model earlier would fail.
            ViewModel.DataModel = result;

            ViewModel.RequestCloseDialog += OnRequestClodeWindow;
        }

        private void OnRequestClodeWindow(object sender, Elnerex.UI.WPF.ViewModels.RequestCloseDialogEventArgs e)
        {
            // Setting DialogResult closes a window shown with ShowDialog and returns the value to
            // the caller.
            DialogResult = e.DialogResult;
        }
    }
}
