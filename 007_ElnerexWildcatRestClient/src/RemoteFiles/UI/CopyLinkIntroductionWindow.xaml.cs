using System;
using System.Windows;
using System.Windows.Interop;
using Elnerex.UI.WPF;
using Elnerex.Wildcat.RestClient.Utils;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.UI
{
    /// <summary>
    /// Shown before a link to a cloud file goes to the clipboard: the user copies the link, or
    /// shares the file instead. The choice is written into the result; closing chooses neither.
    /// </summary>
    public partial class CopyLinkIntroductionWindow : Window
    {
        private readonly CopyLinkIntroductionResult m_result;

        static CopyLinkIntroductionWindow()
        {
            UIUtilities.InitializeWpfUi();
        }

        public CopyLinkIntroductionWindow(IRemoteFilePlace remoteFilePlace, string fileId, CopyLinkIntroductionResult result, IntPtr parentHwnd = default)
        {
            m_result = result;
            if (parentHwnd != IntPtr.Zero)
            {
                new WindowInteropHelper(this).Owner = parentHwnd;
                Appearence.CenterInOwner(this, parentHwnd);
            }

            InitializeComponent();
            Title = RemoteUIUtils.GetServiceName(remoteFilePlace);
        }

        private void OnCopyLink(object sender, RoutedEventArgs e)
        {
            m_result.CopyLink = true;
            DialogResult = true;
        }

        private void OnShare(object sender, RoutedEventArgs e)
        {
            m_result.ShareMindManagerCloud = true;
            DialogResult = true;
        }
    }
}
