/*
 * Exposes, through one lazily created shared instance, whether cloud and on-premises connections
 * are allowed, based on settings read through MmRegistryUtilities.
 */
using Elnerex.IO.Utilities;
using System;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Singleton class for getting values from registry settings.
    /// </summary>
    internal class JiraOptions
    {
        private const string c_AdminInternetConnectionEnabled = "InternetConnectionEnabled";
        private const string c_AdminJiraCloudAccessOverride = "JiraCloudAccessOverride";
        private const string c_AdminJiraOnPremisesAccessOverride = "JiraDataCenterAccessOverride";

        /// <summary>
        /// Each Lazy reads its setting at most once, on first use, and caches it; later changes to
        /// the setting are not seen for the rest of the process.
        /// </summary>
        private static readonly Lazy<JiraOptions> m_instance = new Lazy<JiraOptions>(() => { return new JiraOptions(); });
        private static readonly Lazy<bool> m_internetAccessEnabled = new Lazy<bool>(() => { return MmRegistryUtilities.ReadMmRegistrySetting<bool>(c_AdminInternetConnectionEnabled, true, true); });
        /// <summary>
        /// The overrides are nullable; a null result means no override applies.
        /// </summary>
        private static readonly Lazy<bool?> m_cloudConnectionAccessOverride = new Lazy<bool?>(() => { return MmRegistryUtilities.ReadMmRegistrySetting<bool>(c_AdminJiraCloudAccessOverride, null, true); });
        private static readonly Lazy<bool?> m_onPremisesConnectionAccessOverride = new Lazy<bool?>(() => { return MmRegistryUtilities.ReadMmRegistrySetting<bool>(c_AdminJiraOnPremisesAccessOverride, null, true); });

        /// <summary>
        /// Singleton instance
        /// </summary>
        internal static JiraOptions Instance
        {
            get { return m_instance.Value; }
        }

        private JiraOptions()
        {
        }

        internal bool IsCloudConnectionEnabled
        {
            // A set override wins either way: an override of false disables cloud connections even
            // when the internet setting is true, while a null override falls back to the internet
            // setting.
            get { return m_cloudConnectionAccessOverride.Value ?? m_internetAccessEnabled.Value; }
        }

        internal bool IsOnPremisesConnectionEnabled
        {
            get { return m_onPremisesConnectionAccessOverride.Value ?? m_internetAccessEnabled.Value; }
        }
    }
}
