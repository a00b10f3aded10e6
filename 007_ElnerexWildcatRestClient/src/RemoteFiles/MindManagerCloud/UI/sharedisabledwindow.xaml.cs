/*
 * Code-behind for a WPF window shown when sharing is disabled. It sets up WPF once per type,
 * attaches to an optional native parent window and loads its markup.
 */
using System;
using System.Windows.Interop;
using Elnerex.UI.WPF;
using Elnerex.Wildcat.RestClient.Utils;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    /// <summary>
    /// Interaction logic for ShareDisabledWindow.xaml
    /// </summary>
    public partial class ShareDisabledWindow
    {
        private WindowInteropHelper WindowInterop { get; set; }

        static ShareDisabledWindow()
        {
            UIUtilities.InitializeWpfUi();
        }

        public ShareDisabledWindow(IntPtr parentHwnd = default)
        {
            WindowInterop = new WindowInteropHelper(this);

            // With the default zero handle the window gets no owner and keeps its default
            // position.
            if (parentHwnd != IntPtr.Zero)
            {
                WindowInterop.Owner = parentHwnd;
                Appearence.CenterInOwner(this, parentHwnd);
            }

            InitializeComponent();
        }
    }
}
