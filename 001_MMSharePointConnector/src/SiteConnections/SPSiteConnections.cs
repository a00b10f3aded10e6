using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using Elnerex;

using MMSharePointConnector.Properties;
using O365Comm.Connectors;

namespace MMSharePointConnector.SiteConnections
{
    /// <summary>
    /// SharePoint Connections collection.  Includes methods to manipulate connections in this collection, as well as static methods to 
    /// load, store, and clear user data for these connections.
    /// </summary>
    [Serializable]
    public class SPSiteConnections
    {
        private List<SPSiteConnection> _siteConnections = new List<SPSiteConnection>();
        private static Mutex __mutex = new Mutex();

        #region Construction
        /// <summary>
        /// Default Constructor
        /// </summary>
        public SPSiteConnections()
        {
        }
        #endregion

        #region Public Methods

        public List<SPSiteConnection> Items
        {
            get { return _siteConnections; }
        }

        /// <summary>
        /// Adds a connection to the app level collection, and the command repository.
        /// </summary>
        /// <param name="displayName"></param>
        /// <param name="URL"></param>
        /// <param name="retrieveNameOnConnection"></param>
        public bool AddSiteConnection(string displayName, string URL, bool retrieveNameOnConnection)
        {
            bool returnVal = true;

            SPSiteConnection sc = new SPSiteConnection(displayName, URL);
            sc.UpdateNameOnNextConnection = retrieveNameOnConnection;
            returnVal = AddSiteConnection(sc);

            return returnVal;
        }

        /// <summary>
        /// Adds the ceated site connection to the app level collection, and the command repository.
        /// </summary>
        /// <param name="siteConnection"></param>
        public bool AddSiteConnection(SPSiteConnection siteConnection, bool autoAuthenticate = true)
        {
            bool returnVal = true;
            try
            {
                // The trailing slash is added before the duplicate check and before building the
                // resource key, so "…/a" and "…/a/" produce one connection and one registered
                // list.
                if (!siteConnection.SiteUrl.EndsWith("/"))
                    siteConnection.SiteUrl += "/";

                if (!ContainsSiteConnection(siteConnection))
                {
                    _siteConnections.Add(siteConnection);

                    using (var customResourceManager = ComUtilities.CreateComObjectWrapper(MMAppContext.Instance.MMApp.CustomResourcesManager))
                    {
                        // The resource list key is the lower-cased URL, so registration, renaming
                        // and removal must all derive the key the same way to find the same list.
                        string resourceKey = siteConnection.SiteUrl.ToLowerInvariant();
                        if (!customResourceManager.Item.IsResourceListRegistered(resourceKey))
                            customResourceManager.Item.RegisterResourceList(resourceKey, siteConnection.DisplayName);
                    }

                    // Authentication is only attempted for connections that were actually added. A
                    // duplicate returns false without authenticating.
                    if (!siteConnection.IsAuthenticated && autoAuthenticate)
                        siteConnection.Authenticate(this, false);
                }
                else
                    returnVal = false;

            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex,
                                              Utils.StringFormat(Resources.ErrMsg_CreatingSC, ex.Message),
                                              true);
                returnVal = false;
            }

            return returnVal;
        }

        public bool AddSiteConnections(IEnumerable<SPSiteConnection> newSiteConnections, bool autoAuthenticate)
        {
            bool returnVal = true;
            foreach (SPSiteConnection sc in newSiteConnections)
            {
                // Skips connections already present, so a skipped duplicate does not make the
                // overall result false; only a failed add does.
                if (!ContainsSiteConnection(sc))
                {
                    if (!AddSiteConnection(sc, autoAuthenticate))
                        returnVal = false;
                }
            }

            return returnVal;
        }

      


        /// <summary>
        /// Update Site Name in both SiteConnection as well as MM Custom RepositoriesDropDown instances referring to this connection.
        /// </summary>
        /// <param name="site"></param>
        /// <param name="siteName"></param>
        public bool UpdateSiteNames(SPSiteConnection site, string siteName, bool updateNameOnNextConnection)
        {
            bool returnVal = false;
            try
            {
                // Uses reference membership, so a different instance with the same URL is not
                // renamed and false is returned.
                returnVal = Contains(site);
                if (returnVal)
                {
                    site.DisplayName = siteName;
                    site.UpdateNameOnNextConnection = updateNameOnNextConnection;

                    var customResourceManager = MMAppContext.Instance.MMApp.CustomResourcesManager;
                    string resourceKey = site.SiteUrl.ToLowerInvariant();
                    if (customResourceManager.IsResourceListRegistered(resourceKey))
                    {
                        // Renames the registered resource list as well, so the name shown in the
                        // repository list follows the connection's display name.
                        customResourceManager.GetResourceList(resourceKey).DisplayName = site.DisplayName;
                    }

                }


            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_UpdatingSiteConnection, true);
            }

            return returnVal;
        }

        public bool UpdateLastSuccessDate(string siteConnectionUrl, DateTime lastConnectionDate)
        {
            bool returnVal = false;

            try
            {
                // Every connection whose URL matches exactly is stamped, not just the first one,
                // so duplicates by URL stay in step.
                var connectsToChange = GetSiteConnectionsByUrl(siteConnectionUrl);
                if (connectsToChange.Any())
                {
                    returnVal = true;
                    foreach (SPSiteConnection sc in connectsToChange)
                        sc.LastSuccessfulConnection = lastConnectionDate;
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_UpdatingSiteConnection, true);
            }

            return returnVal;
        }

        public bool UpdateLastAttemptDate(string siteConnectionUrl, DateTime lastAttemptDate)
        {
            bool returnVal = false;

            try
            {
                var connectsToChange = GetSiteConnectionsByUrl(siteConnectionUrl);
                if (connectsToChange.Any())
                {
                    returnVal = true;
                    foreach (SPSiteConnection sc in connectsToChange)
                        sc.LastConnectionAttempt = lastAttemptDate;
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_UpdatingSiteConnection, true);
            }

            return returnVal;
        }

        public bool ContainsSiteConnection(SPSiteConnection siteConnection)
        {
            return GetSiteConnection(siteConnection) != null;
        }

        public bool ContainsSiteConnectionKey(string key)
        {
            return GetSiteConnectionByKey(key) != null;
        }

        public bool ContainsSiteConnectionName(string name)
        {
            return GetSiteConnectionByName(name) != null;
        }

        /// <summary>
        /// Indicates whether or not a connection with the specified url exists.
        ///
        /// </summary>
        /// <param name="url"></param>
        /// <param name="exactMatch">True if only exact matches are desired.  False if starting matches are desired.</param>
        /// <returns></returns>
        public bool ContainsSiteConnectionUrl(string url, bool exactMatch = true)
        {
            return GetSiteConnectionsByUrl(url, exactMatch).Any();
        }

        public bool ContainsSiteConnections(List<SPSiteConnection> siteConnections)
        {
            // Returns true as soon as any one of the given connections is present, not only when
            // all of them are. An empty list yields false.
            bool returnVal = false;
            foreach (SPSiteConnection sc in siteConnections)
            {
                returnVal = this.ContainsSiteConnection(sc);
                if (returnVal)
                    break;
            }

            return returnVal;
        }

        /// <summary>
        /// Indicates whether or not the site collection contains site connections starting with the specificed url fragment.
        /// </summary>
        /// <param name="urls"></param>
        /// <param name="exactMatch">True if only exact matches are desired.  False if starting matches are desired.</param>
        /// <returns></returns>
        public bool ContainsMatchingSiteConnections(List<string> urls, bool exactMatch)
        {
            bool returnVal = false;
            foreach (string url in urls)
            {
                returnVal = this.ContainsSiteConnectionUrl(url, exactMatch);
                if (returnVal)
                    break;
            }

            return returnVal;
        }

        public SPSiteConnection GetMatchingSiteConnection(string name, string url)
        {
            return _siteConnections.FirstOrDefault((s) => s.DisplayName.Equals(name) && Utils.AreSiteUrlsEqual(s.SiteUrl, url));
        }

        /// <summary>
        /// Returns the site connection matching the specified site connection or its url. Returns null if the site connection cannot be found. 
        /// </summary>
        /// <param name="siteConnection"></param>
        /// <returns></returns>
        public SPSiteConnection GetSiteConnection(SPSiteConnection siteConnection)
        {
            if (siteConnection == null)
                return null;

            // Tries the connection's own Equals first, then falls back to a URL match, so a
            // different instance with the same site URL counts as contained.
            return _siteConnections.Find(sc => siteConnection.Equals(sc)) ??
                   GetSiteConnectionByUrl(siteConnection.SiteUrl);
        }

        /// <summary>
        /// Returns the site connection with the specified site.  Returns null if the site connection cannot be found. 
        /// </summary>
        /// <param name="aSite">O365Comm.Connectors.Site</param>
        /// <returns>SPSiteConnection</returns>
        public SPSiteConnection GetSiteConnection(Site aSite)
        {
            return GetSiteConnectionByUrl(SPUtils.GetSiteUriString(aSite));
        }

        public SPSiteConnection GetSiteConnectionByKey(string key)
        {
            SPSiteConnection sc = null;
            foreach (SPSiteConnection tsc in _siteConnections)
                if (tsc.Key.Equals(key))
                {
                    sc = tsc;
                    break;
                }

            return sc;
        }

        public SPSiteConnection GetSiteConnectionByName(string name)
        {
            SPSiteConnection sc = null;
            foreach (SPSiteConnection tsc in _siteConnections)
                if (tsc.DisplayName.Equals(name))
                {
                    sc = tsc;
                    break;
                }

            return sc;
        }

        public SPSiteConnection GetSiteConnectionByUrl(string url)
        {
            return GetSiteConnectionsByUrl(url).FirstOrDefault();
        }

        /// <summary>
        /// Get all site connections that match the passed in URL, and the specified matching parameters.
        /// </summary>
        /// <param name="url">The site connection url to find</param>
        /// <param name="exactMatch">True if an exact match is to be found.  False if a partial match is OK</param>
        /// <returns></returns>
        public IEnumerable<SPSiteConnection> GetSiteConnectionsByUrl(string url, bool exactMatch = true)
        {
            // The method is lazily evaluated, so the list is scanned only when the result is
            // enumerated. Modifying _siteConnections while enumerating the result throws.
            foreach (SPSiteConnection tsc in _siteConnections)
            {
                if (exactMatch)
                {
                    if (Utils.AreSiteUrlsEqual(url, tsc.SiteUrl))
                        yield return tsc;
                }
                else
                {
                    string newUrl = Utils.PrepareUrl(url).ToUpper();
                    string existingUrl = Utils.PrepareUrl(tsc.SiteUrl).ToUpper();
                    if (newUrl.StartsWith(existingUrl))
                        yield return tsc;
                }
            }
        }

        /// <summary>
        /// Removes all connections from the collection.
        /// </summary>
        public void Clear()
        {
            _siteConnections.Clear();
        }

        public bool Contains(SPSiteConnection site)
        {
            return _siteConnections.Contains(site);
        }

        /// <summary>
        /// Removes a connection from the app level collection, and from the command repository.
        /// </summary>
        /// <param name="connectionKey"></param>
        public bool Remove(string connectionKey)
        {
            bool returnVal = true;

            try
            {
                SPSiteConnection sc = GetSiteConnectionByKey(connectionKey);
                if (sc != null)
                {
                    // The connection is removed from the list first, so if unregistering or
                    // removing authorization throws, it stays out of the list while false is
                    // returned.
                    _siteConnections.Remove(sc);
                    var customResourceManager = MMAppContext.Instance.MMApp.CustomResourcesManager;
                    // The key is the same lower-cased URL used when the list was registered.
                    string resourceKey = sc.SiteUrl.ToLowerInvariant();
                    if (customResourceManager.IsResourceListRegistered(resourceKey))
                        customResourceManager.UnregisterResourceList(resourceKey);
                    // Drops the saved authorization for this site URL, so re-adding the site
                    // requires signing in again.
                    O365Comm.REST.AuthorizationsManager.RemoveAuthorization(new Uri(sc.SiteUrl), true);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Unable to Remove Site Connection " + connectionKey);
                returnVal = false;
            }

            return returnVal;
        }

        /// <summary>
        /// Remove Duplicates.  Returns true if duplicates were removed.
        /// </summary>
        /// <returns></returns>
        public bool RemoveDuplicates()
        {
            // Duplicates are judged by URL. Distinct keeps the first connection seen for each URL
            // and drops the later ones.
            bool returnVal = _siteConnections.HasDuplicates(SPSiteConnectionByUrlEqualityComparer.Instance);
            if (returnVal)
                _siteConnections = _siteConnections.Distinct(SPSiteConnectionByUrlEqualityComparer.Instance).ToList();

            return returnVal;
        }

        #endregion

        #region Overrides
        public override bool Equals(object obj)
        {
            bool returnValue = false;
            try
            {
                if (obj is SPSiteConnections)
                {
                    SPSiteConnections newSiteConnections = obj as SPSiteConnections;
                    // Compares item sets without regard to order, so two collections holding the
                    // same connections in a different order are equal.
                    returnValue = EnumerableEqualityUtilities.UnorderedEquals(this.Items, newSiteConnections.Items, null, true);
                }
            }
            catch (Exception ex)
            {
                returnValue = false;
                Logging.LogException(ex, "Error comparing SiteConnection");
            }

            return returnValue;
        }

        public override int GetHashCode()
        {
            // Hashes the items with the same utility Equals uses, keeping the Equals and
            // GetHashCode contract.
            return EnumerableEqualityUtilities.GetHashCode(this.Items, null);
        }

        /// <summary>
        /// Compares own urls to those in another SiteConnectiosn instance.
        /// </summary>
        /// <param name="testSiteConnections"></param>
        /// <returns></returns>
        public bool UrlsMatch(SPSiteConnections testSiteConnections)
        {
            bool returnValue = false;
            try
            {
                // A differing count means no match. With equal counts, each of this collection's
                // URLs must exist exactly in the other one. Duplicate URLs on one side can still
                // pass this check.
                if (testSiteConnections != null && testSiteConnections.Items.Count == this.Items.Count)
                {
                    returnValue = true;
                    foreach (var testSiteConnection in this.Items)
                    {
                        if (!testSiteConnections.ContainsSiteConnectionUrl(testSiteConnection.SiteUrl))
                        {
                            returnValue = false;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                returnValue = false;
                Logging.LogException(ex, "Error comparing SiteConnection");
            }

            return returnValue;
        }
        #endregion

        /// <summary>
        /// Simple URL Validation.  There's still a chance that the user attempts to connect and is still unable to validate, 
        /// however this will weed out a good percentage of invalid URLs
        /// </summary>
        /// <param name="url"></param>
        public static bool IsValidUrl(string url, bool silent)
        {
            bool returnVal = true;

            try
            {
                // A blank input is never passed to PrepareUrl. A null result from PrepareUrl
                // becomes blank and is rejected on the next line.
                string urlToProcess = Utils.IsBlank(url) ? string.Empty : Utils.PrepareUrl(url)?.Trim();

                returnVal = !Utils.IsBlank(urlToProcess);
                if (returnVal)
                {
                    // A relative or malformed string makes the Uri constructor throw, which the
                    // catch turns into false. Only http and https schemes are accepted.
                    Uri uri = new Uri(urlToProcess);
                    returnVal = uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps;
                }
            }
            catch
            {
                returnVal = false;
            }

            if (!returnVal && !silent)
                UIMessaging.ShowMsg(Resources.Msg_EnterAValidUrl);


            return returnVal;
        }


        public static void ClearUserData(string siteConnectionsPath)
        {
            // Loads, clears and saves back to the same file.
            SPSiteConnections siteConnections = LoadConnections(siteConnectionsPath);
            ClearUserData(siteConnections);
            Store(siteConnections, siteConnectionsPath);
        }

        public static void ClearUserData(SPSiteConnections siteConnections)
        {
            if (siteConnections != null)
                foreach (SPSiteConnection siteConnection in siteConnections.Items)
                    siteConnection.ClearUserData();
        }


        public static SPSiteConnections LoadConnections()
        {
            Logging.Log("LoadConnections called.  No path passed in.  Getting Site Connections path.");
            string siteConnectionsPath = MMUtils.GetSiteConnectionsFilePath();
            Logging.Log("siteConnectionsPath is " + siteConnectionsPath);
            return LoadConnections(siteConnectionsPath);
        }
        /// <summary>
        /// Loads site connections from and XML file previously saved containing serialized SiteConnections.  
        /// Use the overloaded Store function passing in the path to load site connections from a different path.
        /// </summary>
        /// <param name="siteConnectionsPath"></param>
        /// <returns></returns>
        public static SPSiteConnections LoadConnections(string siteConnectionsPath)
        {
            // Serializes loading against Store through one process-wide mutex, so a load never
            // reads a file that Store is halfway through writing.
            __mutex.WaitOne();

            SPSiteConnections returnVal = null;
            FileStream fileStream = null;
            XmlReader reader = null;

            try
            {
                Logging.EnteringMethod();

                Logging.Log("Checking to see if site connections path " + siteConnectionsPath + " exists.");
                if (File.Exists(siteConnectionsPath))
                {
                    Logging.Log("The site connections path exists.  Instantiating a new SPSiteConnections.");
                    returnVal = new SPSiteConnections();
                    
                    Logging.Log("Instantiating an xmlSerializer.");
                    XmlSerializer deSerial = new XmlSerializer(returnVal.GetType());
                                        
                    Logging.Log("Opening a filestream.");
                    fileStream = new FileStream(siteConnectionsPath, FileMode.Open);
                    
                    Logging.Log("Creating a XML Text Reader.");
                    // Setting XmlResolver to null stops the reader from resolving external
                    // entities or DTDs referenced by the file.
                    reader = new XmlTextReader(fileStream) { XmlResolver = null };
                    
                    Logging.Log("Deserializing the file.");
                    returnVal = deSerial.Deserialize(reader) as SPSiteConnections;

                    // Append trailing '/' if missing                    
                    foreach (SPSiteConnection siteConnection in returnVal.Items)
                    {
                        
                        if (!siteConnection.SiteUrl.EndsWith("/"))
                            siteConnection.SiteUrl += "/";
                    }
                }
                else
                {
                    Logging.Log("The site connections path '" + siteConnectionsPath + " does not exist.  It will be created when the connections are stored.");
                }

                // Covers both a missing file and a document that deserializes to something other
                // than SPSiteConnections, so callers get an empty collection instead of null in
                // those cases. If an exception is thrown, returnVal stays null (or holds whatever
                // the failed step left), and null is what gets returned.
                if (returnVal == null)
                    returnVal = new SPSiteConnections();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error loading the Site Connections file - " + siteConnectionsPath + ".");
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Resources.ErrMsg_LoadSCFileNoEx, siteConnectionsPath));
            }
            finally
            {
                closeReader(reader);
                closeFileStream(fileStream);                

                __mutex.ReleaseMutex();

                Logging.ExitingMethod();
            }

            return returnVal;
        }

        private static void closeReader(XmlReader reader)
        {
            try
            {
                if (reader != null && reader.ReadState != ReadState.Closed)
                {
                    Logging.Log("Closing the reader.");
                    reader.Close();
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error closing reader while loading Site Connections.");
            }
        }

        private static void closeFileStream(FileStream aFileStream)
        {
            try
            {
                if (aFileStream != null)
                {
                    Logging.Log("Closing the filestream.");
                    aFileStream.Close();
                    aFileStream.Dispose();
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error closing filestream while loading Site Connections.");
            }
        }

        /// <summary>
        /// Finds a unique name for the connection by adding a number to the end of base.  
        /// Attempts to add the count to the end of the base, and if that's not unique, it removes the count, and trys again until it finds a unique name.
        /// </summary>
        /// <param name="siteConnections"></param>
        /// <param name="baseName"></param>
        /// <returns></returns>
        public static string GetUniqueSiteName(SPSiteConnections siteConnections, string baseName)
        {
            var existingNames = siteConnections.Items.Select(sc => sc.DisplayName);
            return Utils.GenerateUniqueNameWithCounter(baseName, existingNames);            
        }

        /// <summary>
        /// Serializes and saves the SiteConnections to the XML file located at 
        /// the site connections file path.  Use the overloaded Store function passing in the path to store the site connections at a different path.
        /// </summary>
        /// <returns></returns>
        public static bool Store(SPSiteConnections siteConnections)
        {
            string siteConnectionsPath = MMUtils.GetSiteConnectionsFilePath();
            return Store(siteConnections, siteConnectionsPath);
        }

        public static bool Store(SPSiteConnections siteConnections, string siteConnectionsPath)
        {
            // Shares the mutex with LoadConnections, so a write and a read of the connections file
            // never overlap.
            __mutex.WaitOne();

            Logging.EnteringMethod();
            bool returnVal = true;
            try
            {
                Logging.Log("Site connection path is " + siteConnectionsPath);
                // Creates the parent folder when needed, so the first save works on a fresh
                // profile.
                DirectoryInfo diF = Directory.GetParent(siteConnectionsPath);
                if (!diF.Exists)
                {
                    Logging.Log("The directory " + diF.ToString() + " does not exist.  Creating it.");
                    diF.Create();
                }
                Logging.Log("Creating new stream writer for file path.");
                // StreamWriter with no append flag truncates and rewrites the whole file, so the
                // stored list always replaces the previous contents.
                using (TextWriter writer = TextWriter.Synchronized(new StreamWriter(siteConnectionsPath)))
                {
                    try
                    {
                        Logging.Log("Instantiating XML serializer.");
                        XmlSerializer serial = new XmlSerializer(typeof(SPSiteConnections));

                        Logging.Log("Serializing siteConnections.");
                        serial.Serialize(writer, siteConnections);

                        Logging.Log("Closing the streamwriter.");
                        writer.Close();
                    }
                    catch (Exception ex)
                    {
                        returnVal = false;
                        Utils.DebugWriteLine(ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Utils.StringFormat(Resources.ErrMsg_StoreSC, ex.Message), true);
            }
            finally
            {
                __mutex.ReleaseMutex();
                Logging.ExitingMethod();
            }

            return returnVal;
        }
    }
}
