#region Namespaces
using System;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

using Extensibility;
using Elnerex.MindManager.Interop;
using System.Runtime.InteropServices;
using System.Text;
#endregion

namespace Elnerex
{
    /// <summary>
    /// Static utility methods shared by the add-ins
    /// </summary>
    public static class AddInUtilities
    {
        /// <summary>
        /// The size in characters of the userName
        /// </summary>
        public static int CRED_MAX_USERNAME_LENGTH = 513;

        /// <summary>
        /// The size in characters of the password
        /// </summary>
        public static int CREDUI_MAX_PASSWORD_LENGTH = 256;

        #region COM CredUIPromptForCredentials for Admin Component
        /// <summary>
        /// Flags for the CredUIPromptForCredentials method
        /// </summary>
        public enum CREDUI_FLAGS : int
        {
            /// <summary>
            /// Notify the user of an incorrect password
            /// </summary>
            INCORRECT_PASSWORD = 0x1,
            /// <summary>
            /// The password is not saved
            /// </summary>
            DO_NOT_PERSIST = 0x2,
            /// <summary>
            /// Return the credentials of a user with administrator privileges
            /// </summary>
            REQUEST_ADMINISTRATOR = 0x4,
            /// <summary>
            /// Do not enumerate certificates
            /// </summary>
            EXCLUDE_CERTIFICATES = 0x8,
            /// <summary>
            /// Require valid certificate credentials
            /// </summary>
            REQUIRE_CERTIFICATE = 0x10,
            /// <summary>
            /// Show a save cetificate check box
            /// </summary>
            SHOW_SAVE_CHECK_BOX = 0x40,
            /// <summary>
            /// An entry is required
            /// </summary>
            ALWAYS_SHOW_UI = 0x80,
            /// <summary>
            /// Force the user to select a smart card
            /// </summary>
            REQUIRE_SMARTCARD = 0x100,
            /// <summary>
            /// Allow user to enter password alone, otherwise user name is required also
            /// </summary>
            PASSWORD_ONLY_OK = 0x200,
            /// <summary>
            /// Validate the user name entered
            /// </summary>
            VALIDATE_USERNAME = 0x400,
            /// <summary>
            /// The string must be in the format username@domain
            /// </summary>
            COMPLETE_USERNAME = 0x800,
            /// <summary>
            /// Persist the credentials
            /// </summary>
            PERSIST = 0x1000,
            /// <summary>
            /// Prevent display of cached credentials
            /// </summary>
            SERVER_CREDENTIAL = 0x4000,
            /// <summary>
            /// Input a new password
            /// </summary>
            EXPECT_CONFIRMATION = 0x20000,
            /// <summary>
            /// Repopulate a generic credential
            /// </summary>
            GENERIC_CREDENTIALS = 0x40000,
            /// <summary>
            /// Determine which is the username and which is the target
            /// </summary>
            USERNAME_TARGET_CREDENTIALS = 0x80000,
            /// <summary>
            /// Do not allow user name changes
            /// </summary>
            KEEP_USERNAME = 0x100000,
        }

        /// <summary>
        /// This structure is used by the CredUIPromptForCredentials API
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct CREDUI_INFO {
            /// <summary>
            /// Size of structure
            /// </summary>
            public int cbSize;
            /// <summary>
            /// HWND of parent
            /// </summary>
            public IntPtr hwndParent;
            /// <summary>
            /// The text that is displayed as the message in the credentials dialog
            /// </summary>
            public string pszMessageText;
            /// <summary>
            /// The text that is displayed as the title in the credentials dialog
            /// </summary>
            public string pszCaptionText;
            /// <summary>
            /// The image to display in the credentials dialog
            /// </summary>
            public IntPtr hbmBanner;
        }

        /// <summary>
        /// Return codes for the CredUIPromptForCredentials method
        /// </summary>
        public enum CredUIReturnCodes : int
        {
            /// <summary>
            /// Success
            /// </summary>
            NO_ERROR = 0,
            /// <summary>
            /// User cancelled the dialog
            /// </summary>
            ERROR_CANCELLED = 1223,
            /// <summary>
            /// User has not logged onto the machine
            /// </summary>
            ERROR_NO_SUCH_LOGON_SESSION = 1312,
            /// <summary>
            /// Specified target does not exist
            /// </summary>
            ERROR_NOT_FOUND = 1168,
            /// <summary>
            /// Invalid user
            /// </summary>
            ERROR_INVALID_ACCOUNT_NAME = 1315,
            /// <summary>
            /// The buffer size is too small
            /// </summary>
            ERROR_INSUFFICIENT_BUFFER = 122,
            /// <summary>
            /// Incorrect parameter
            /// </summary>
            ERROR_INVALID_PARAMETER = 87,
            /// <summary>
            /// Invalid flags parameter passed to the CredUIPromptForCredentials method
            /// </summary>
            ERROR_INVALID_FLAGS = 1004
        }

        /// <summary>
        /// Displays a standard Windows authentication dialog asking the user for a name and password
        /// </summary>
        /// <param name="creditUR">Information about the credentials</param>
        /// <param name="targetName">Server name</param>
        /// <param name="reserved1">Reserved</param>
        /// <param name="iError">Error numer that is displayed as a tool tip over the UI</param>
        /// <param name="userName">Empty stringBuilder to accept the username from the user</param>
        /// <param name="maxUserName">Maximum number of characters for the stringBuilder</param>
        /// <param name="password">Empty stringBuilder to accept the passowrd from the user</param>
        /// <param name="maxPassword">Maximum number of characters for the stringBuilder</param>
        /// <param name="pfSave">Flag the determines if the credentials are saved</param>
        /// <param name="flags">Flag are configure the dialog used to accept the credentials</param>
        /// <returns>
        /// NO_ERROR-Success
        /// ERROR_CANCELLED-User cancelled the dialog
        /// ERROR_NO_SUCH_LOGON_SESSION-User has not logged onto the machine
        /// ERROR_NOT_FOUND-Specified target does not exist
        /// ERROR_INVALID_ACCOUNT_NAME-Invalid user
        /// ERROR_INSUFFICIENT_BUFFER-The buffer size is too small
        /// ERROR_INVALID_PARAMETER = Incorrect parameter
        /// ERROR_INVALID_FLAGS = Invalid flags parameter passed to the CredUIPromptForCredentials method
        /// </returns>
        [DllImport("credui", EntryPoint = "CredUIPromptForCredentials", CharSet = CharSet.Unicode)]
         public static extern CredUIReturnCodes CredUIPromptForCredentials(ref CREDUI_INFO creditUR, StringBuilder targetName, IntPtr reserved1, int iError, StringBuilder userName, int maxUserName, StringBuilder password, int maxPassword, [MarshalAs(UnmanagedType.Bool)] ref bool pfSave, CREDUI_FLAGS flags);
        #endregion

        /// <summary>
        /// Gets the Assembly Title
        /// </summary>
        public static string AssemblyTitle
        {
            // Throws if the assembly carries no AssemblyTitle attribute, because the first array
            // element is read without a length check.
            get
            {
                // Get all Title attributes on this assembly
                object[] attributes = typeof(AddInUtilities).Assembly.GetCustomAttributes(typeof(AssemblyTitleAttribute), true);
                // Select the first one
                AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute)attributes[0];
                return titleAttribute.Title;
            }
        }

        /// <summary>
        /// Determine the full path name for the file in the "sys" folder. This path should be used any time you are 
        /// looking for an image in your add-in.
        /// </summary>
        /// <param name="fileName">Use this to provide the file name. We may be changing the directory structure so to 
        /// make the transition easier in the future make all references to sys files through this method</param>
        /// <returns>The new full path for the file in the sys folder</returns>
        public static string ImagePath(string fileName)
        {
            // Resolved against the location of this assembly rather than the host's folder, so
            // images must be deployed in a "sys" folder beside the add-in DLL.
            string pathName = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "sys");
            pathName = Path.Combine(pathName, fileName);
            return pathName;
        }

        /// <summary>
        /// Determines the full path for the localized image file. For example, for Image.png and the
        /// language code fr-fr, Image.fr-fr.png is looked for first, then Image.fr.png. If no localized
        /// file is found, the path of Image.png is returned.
        /// </summary>
        /// <param name="fileName">Provide the file name</param>
        /// <param name="languageCode">Provide the language code. Tthis will typically come from the MindManger.getLanguageCode method</param>
        /// <returns>The new full path for the localized file</returns>
        public static string LocalizableImagePath(string fileName, string languageCode)
        {
            // The unlocalized path is the fallback, and it is returned even when that file does
            // not exist.
            string result = ImagePath(fileName);
            // A null or empty language code skips the lookup and returns the unlocalized path.
            if (!String.IsNullOrEmpty(languageCode))
            {
                string imageExtention = Path.GetExtension(fileName);
                string imageNameNoExt = Path.GetFileNameWithoutExtension(fileName);
                string checkImagePath = ImagePath(imageNameNoExt + "." + languageCode + imageExtention);

                bool isCheckFileFound = File.Exists(checkImagePath);

                // Strips one trailing "-segment" per pass, so "zh-hant-tw" tries "zh-hant-tw",
                // then "zh-hant", then "zh".
                while (!isCheckFileFound)
                {
                    int langugeIndex = languageCode.LastIndexOf('-');
                    // A dash at index 0 or no dash at all stops the search, so the language code
                    // is never cut down to an empty string.
                    if (langugeIndex <= 0)
                        break;

                    languageCode = languageCode.Substring(0, langugeIndex);
                    checkImagePath = ImagePath(imageNameNoExt + "." + languageCode + imageExtention);

                    isCheckFileFound = File.Exists(checkImagePath);
                }

                if (isCheckFileFound)
                    result = checkImagePath;
            }
            return result;
        }

        /// <summary>
        /// Gets the MindManager registry location.
        /// </summary>
        public static String MmRegistrySoftwareLocation
        {
            // Every registry lookup in this class is built on this base path, so changing it moves
            // all of them.
            get { return Elnerex.IO.Utilities.MmRegistryUtilities.MmRegistrySoftwareLocation; }
        }

        /// <summary>
        /// Gets an administrative registry value and retrieves the value. Checks HKEY_CURRENT_USER first 
        /// and HKEY_LOCAL_MACHINE second if the registry key can't be opened  or retrieved
        /// </summary>
        /// <param name="valueName">Name of the value to retrieve</param>
        /// <returns>OBJECT</returns>
        public static object GetAdminRegistrySetting(string valueName)
        {
            // First check HKCU
            object value = GetRegistrySettingsValue(Microsoft.Win32.Registry.CurrentUser, valueName);
            // A per-user value wins over a machine-wide one; HKLM is read only when HKCU has no
            // Settings key or no such value.
            if (value == null)
            {
                // Then HKLM
                value = GetRegistrySettingsValue(Microsoft.Win32.Registry.LocalMachine, valueName);
            }

            return value;
        }

        /// <summary>
        /// Makes the bool values from a registry key consistent with MindManager behavior
        /// </summary>
        /// <param name="key">The registry key to look for the value</param>
        /// <param name="valueName">The registry key value to lookup</param>
        /// <param name="defaultValue">The default value to return if the registry setting is not found</param>
        /// <returns>Returns false if the value is "0", true for any other value, and the default value if the value is not found</returns>
        public static bool GetRegistryBoolValue(Microsoft.Win32.RegistryKey key, string valueName, bool defaultValue)
        {
            // Throws if key is null; the caller must pass an open key.
            object value = key.GetValue(valueName);
            bool ret = defaultValue;

            // Any present value, of any type, other than the text "0" counts as true, so "false"
            // or an empty string both read as true.
            if (value != null)
                ret = (value.ToString() != "0");

            return ret;
        }

        /// <summary>
        /// Gets an administrative registry value and retrieves the value. Checks HKEY_CURRENT_USER first 
        /// and HKEY_LOCAL_MACHINE second if the registry key can't be opened  or retrieved
        /// </summary>
        /// <param name="valueName">Name of the value to retrieve</param>
        /// <param name="defaultValue">Returned if the valueName is not found</param>
        /// <returns>true if the value is present in the registry and is not 0, the default value if the value is not present. false otherwise</returns>
        public static bool GetAdminRegistrySetting(string valueName, bool defaultValue)
        {
            bool ret = defaultValue;

            object value = GetAdminRegistrySetting(valueName);

            // Uses the same rule as GetRegistryBoolValue: only the text "0" is false.
            if (value != null)
                ret = (value.ToString() != "0");

            return ret;
        }

        /// <summary>
        /// Checks to see if the LiveServiceDirectory is enables internet connection or not
        /// </summary>
        /// <returns> bool</returns>
        public static bool IsLSDInternetConnectionEnabled()
        {
            // Defaults to enabled when neither hive defines the value.
            return AddInUtilities.GetAdminRegistrySetting("InternetConnectionEnabled", true);
        }

        /// <summary>
        /// Center form to the midle of the whole application (including ribbon if present)
        /// </summary>
        /// <param name="application">MindManager application object</param>
        /// <param name="form">Form to center in the application</param>
        [CLSCompliant(false)]
        public static void CenterForm(Elnerex.MindManager.Interop.Application application, System.Windows.Forms.Form form)
        {
            // Centers over the host's outer bounds. For example, a host at Left 100 with Width
            // 1000 and a form 400 wide gives a left edge of 100 + 300 = 400.
            int left = application.Left + (application.Width - form.Width) / 2;
            // Despite its name, this holds the vertical (top) coordinate.
            int right = application.Top + (application.Height - form.Height) / 2;

            form.SetDesktopLocation(left, right);
        }

        /// <summary>
        /// Gets the MindManager registry location for settings.
        /// </summary>
        public static String SettingsKeyName
        {
            // The trailing backslash is part of the subkey name passed to OpenSubKey.
            get { return Elnerex.IO.Utilities.MmRegistryUtilities.MmRegistrySoftwareLocation + "\\Settings\\"; }
        }

        /// <summary>
        /// Retrieves the registry setting name and value.
        /// </summary>
        /// <param name="registryHive">Registry hive to open</param>
        /// <param name="valueName">Name of setting</param>
        /// <returns>OBJECT</returns>
        private static object GetRegistrySettingsValue(Microsoft.Win32.RegistryKey registryHive, string valueName)
        {
            object regValue = null;
            // Opened read-only and returned as null when missing, so an absent key behaves the
            // same as an absent value.
            Microsoft.Win32.RegistryKey key = registryHive.OpenSubKey(SettingsKeyName);
            if (key != null)
            {
                regValue = key.GetValue(valueName);
            }

            return regValue;
        }
    }
}
