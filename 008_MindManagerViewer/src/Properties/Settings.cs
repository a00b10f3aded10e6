/*
 * Two user-scoped booleans backed by ApplicationSettingsBase, each true until a value is saved;
 * changes stay in memory until Save is called, which the RibbonBarManager setters do at once.
 */
using System.Configuration;

namespace Mm8Browser.Properties
{
    /// <summary>
    /// The viewer's user settings: whether hyperlinks and attachments open in the pane.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// One shared instance wrapped by Synchronized, so every caller reads and writes the same
        /// values through one settings object.
        /// </summary>
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool AutoViewHyperlinks
        {
            get { return (bool)this["AutoViewHyperlinks"]; }
            set { this["AutoViewHyperlinks"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool AutoViewAttachments
        {
            get { return (bool)this["AutoViewAttachments"]; }
            set { this["AutoViewAttachments"] = value; }
        }
    }
}
