/*
 * Keeps the application's one set of site connections in a static field and writes it back after
 * changes. The field stays null until Load assigns it, and every other member reads it through
 * `_siteConnections` or `Connections` without a null check. The three update methods change the
 * set, call Store, and send any exception to ErrorHandling.HandleException instead of throwing it.
 * ImportSiteConnections merges connections from another file into the set, renaming any whose
 * display name clashes, and reports failures to the user.
 */
using Localization = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.SiteConnections
{
    public static class AppSiteConnections
    {
        /// <summary>
        /// Shared by every member here; Store writes whatever this holds, including null if Load
        /// has not run.
        /// </summary>
        private static SPSiteConnections _siteConnections;
        public static SPSiteConnections Connections { get { return _siteConnections; } }


        public static void Store()
        {
            SPSiteConnections.Store(_siteConnections);
        }

        public static void Load()
        {
            _siteConnections = SPSiteConnections.LoadConnections();
        }

        public static void UpdateSiteNames(SPSiteConnection site, string siteName, bool updateNameOnNextConnection)
        {
            try
            {
                // A null or empty siteName skips the update. Store runs only when the set reports
                // a change, so an unchanged name causes no write.
                if (!string.IsNullOrEmpty(siteName) && _siteConnections.UpdateSiteNames(site, siteName, updateNameOnNextConnection))
                {
                    Store();
                }
            }
            catch (System.Exception ex)
            {
                ErrorHandling.HandleException(ex, Localization.ErrMsg_UpdatingSiteConnection);
            }
        }

        public static bool UpdateLastSuccessDate(string siteConnectionUrl, System.DateTime lastConnectionDate)
        {
            var updated = false;
            try
            {
                // If this assignment succeeds and Store then throws, the method still returns the
                // true already held in `updated`.
                updated = _siteConnections.UpdateLastSuccessDate(siteConnectionUrl, lastConnectionDate);
                // Store runs even when the update returned false, so every call that doesn't throw
                // writes the set.
                Store();
            }
            catch (System.Exception ex)
            {
                ErrorHandling.HandleException(ex, Localization.ErrMsg_UpdatingSiteConnection);
            }

            return updated;
        }

        public static bool UpdateLastAttemptDate(string siteConnectionUrl, System.DateTime lastAttemptDate)
        {
            var updated = false;
            try
            {
                updated = _siteConnections.UpdateLastAttemptDate(siteConnectionUrl, lastAttemptDate);
                // Same order as UpdateLastSuccessDate: the set is written whether or not a
                // connection matched the URL.
                Store();
            }
            catch (System.Exception ex)
            {
                ErrorHandling.HandleException(ex, Localization.ErrMsg_UpdatingSiteConnection);
            }

            return updated;
        }

        public static bool ImportSiteConnections(string fileName)
        {
            var result = true;
            try
            {
                // A missing file shows an error and returns false without touching the set.
                if (System.IO.File.Exists(fileName) == false)
                {
                    result = false;
                    UIMessaging.ShowErrorMsg(string.Format(Localization.ErrMsg_UnableToLoadSitesErrorFormat, fileName));
                }
                else
                {
                    var sp = SPSiteConnections.LoadConnections(fileName);
                    // A null load result leaves the set unchanged, and the method still returns
                    // true.
                    if (sp != null)
                    {
                        foreach (var s in sp.Items)
                        {
                            // Connections already in the set are skipped. A new one whose display
                            // name is taken is renamed by GetUniqueSiteName before it is added.
                            if (!Connections.ContainsSiteConnection(s))
                            {
                                if (Connections.ContainsSiteConnectionName(s.DisplayName))
                                {
                                    s.DisplayName = SPSiteConnections.GetUniqueSiteName(Connections, s.DisplayName);
                                }

                                // Nothing here calls Store, so imported connections are written
                                // only by a later Store call.
                                Connections.AddSiteConnection(s, true);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Connections added before the failure stay in the set, but the caller gets false.
                Logging.LogException(ex, "Error importing SiteConnections file - " + fileName);
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Localization.ErrMsg_LoadSCFileNoEx, fileName));
                result = false;
            }
            return result;
        }

    }
}
