/*
 * Dialog-side helpers for remote file places. One turns a place's interface type into a localized
 * service display name. The other shows the copy-link introduction window modally and hands back
 * the flags it records.
 */
using System;
using Elnerex.Wildcat.RestClient.Properties;
using Elnerex.Wildcat.RestClient.RemoteFiles.UI;
using System.Security.Authentication;
using System.Net.Http;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    internal static class RemoteUIUtils
    {
        internal static int LoginVisibilityDelay => 3000;

        /// <summary>
        /// Tests the interfaces in the order written, and the first match wins. A place
        /// implementing none of them, or a null place, gives an empty string.
        /// </summary>
        internal static string GetServiceName(IRemoteFilePlace remotePlace)
        {
            string serviceName = string.Empty;
            if (remotePlace is IBoxRemoteFilePlace)
            {
                serviceName = Resources.BoxServiceName;
            }
            else if (remotePlace is IDropboxRemoteFilePlace)
            {
                serviceName = Resources.DropboxServiceName;
            }
            else if (remotePlace is IGoogleDriveRemoteFilePlace)
            {
                serviceName = Resources.GoogleDriveServiceName;
            }
            else if (remotePlace is IOneDriveRemoteFilePlace)
            {
                serviceName = Resources.OneDriveServiceName;
            }
            else if (remotePlace is ISharePointRemoteFilePlace)
            {
                serviceName = Resources.SharePointServiceName;
            }
            else if (remotePlace is IMindManagerCloudRemoteFilePlace)
            {
                serviceName = Resources.MindManagerCloudServiceName;
            }
            return serviceName;
        }

        /// <summary>
        /// The window receives this same result object, so any values it sets can be read once
        /// ShowDialog returns. When the place has no host, IntPtr.Zero is passed in place of a
        /// window handle.
        /// </summary>
        internal static CopyLinkIntroductionResult ShowCopyLinkIntroduction(IRemoteFilePlace remoteFilePlace, string fileId)
        {
            var result = new CopyLinkIntroductionResult();
            var clWindow = new CopyLinkIntroductionWindow(remoteFilePlace, fileId, result, remoteFilePlace.Host?.HostHWND ?? IntPtr.Zero);
            clWindow.ShowDialog();
            return result;
        }
    }
}
