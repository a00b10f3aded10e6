using System;
using Microsoft.Win32;

namespace MindManagerViewer
{
    /// <summary>
    /// The viewer's settings under HKEY_CURRENT_USER\Software\Elnerex\Mm8Browser.
    /// </summary>
    public static class RegistryHelper
    {
        internal const string KeyPath = @"Software\Elnerex\Mm8Browser";
        private const int DefaultBrowserWidth = 400;

        /// <summary>
        /// Width of the browser pane, kept from one session to the next.
        /// </summary>
        public static int BrowserWidth
        {
            get
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(KeyPath))
                {
                    object value = key?.GetValue("BrowserWidth");
                    return value is int width && width > 0 ? width : DefaultBrowserWidth;
                }
            }
            set
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(KeyPath))
                {
                    key.SetValue("BrowserWidth", value, RegistryValueKind.DWord);
                }
            }
        }
    }

    public static class RegistryOperations
    {
        /// <summary>
        /// Drops the temporary link dimensions a previous session left under the viewer's key.
        /// </summary>
        public static void RemoveDimensionsTempLinks()
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(RegistryHelper.KeyPath, true))
            {
                key?.DeleteSubKeyTree(@"Dimensions\TempLinks", false);
            }
        }
    }
}
