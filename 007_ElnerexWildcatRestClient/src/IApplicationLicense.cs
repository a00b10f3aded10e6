/*
 * License state that the host exposes: cloud, trial and offline edition flags, a change event, an
 * async cloud license lookup, trial start, and an upgrade prompt that takes a purchase URL.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    public interface IApplicationLicense
    {
        event EventHandler LicenseChanged;

        bool IsCloud { get; }
        bool IsCloudPerpetual { get; }
        bool IsCloudEnterpriseEdition { get; }
        bool IsTrial { get; }
        bool IsEligibleForTrial { get; }
        bool IsOffline { get; }
        bool IsOfflineEnterpriseEdition { get; }
        bool IsOfflineGoldEdition { get; }
        /// <summary>
        /// The params array lets callers pass any number of product strings, including none. The
        /// result maps string keys to CloudProductLicense values.
        /// </summary>
        Task<Dictionary<string, CloudProductLicense>> GetCloudProductLicenseAsync(params string[] product);
        Task StartTrialLicenseAsync();
        void ShowUpgradeLicense(string purchaseUrl);
    }
}
