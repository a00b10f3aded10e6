/*
 * Watches the host's embedded browser add-in and refreshes parts of the active map after a list
 * item form is left. Initialize looks up the viewer add-in, subscribes to its URL-loaded event and
 * fixes a refresh mode from the settings. Each loaded URL is compared with the previous one:
 * leaving an edit or new form records the item's site, and the sites are refreshed either right
 * away or when the browser shows a blank page. The class also opens URLs in that browser pane, and
 * Dispose unsubscribes from the add-in.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace MMSharePointConnector.MMHelpers
{
    public class MMEmbeddedBrowser : IDisposable
    {
        /// <summary>
        /// Chooses when map refreshes happen. BrowserClose batches the sites until a blank page
        /// loads, and URLChanged refreshes after every form that is left. Unknown is the default
        /// until Initialize picks one.
        /// </summary>
        public enum RefreshGesture
        {
            Unknown,
            BrowserClose, // Refresh on Browser close.
            URLChanged
        };

        #region Constructors

        public MMEmbeddedBrowser()
        {
        }

        /// <summary>
        /// Returns false only when an exception is thrown; a missing add-in still returns true but
        /// leaves IsBrowserAddInEnabled false. The refresh mode is read once here, so a later
        /// settings change has no effect until Initialize runs again.
        /// </summary>
        public bool Initialize(Application mmApp)
        {
            bool initialized = true;

            try
            {
                getViewerAddIn(mmApp);

                if (_viewerAddIn != null)
                {
                    _isBrowserAddInEnabled = true;
                    // The handler is kept in a field so that Dispose can detach the same delegate
                    // instance.
                    _browserURLloadEventHandler = new MindManagerViewer.BrowserUrlLoadedEventHandler(viewerAddIn_BrowserUrlLoaded);
                    _viewerAddIn.BrowserUrlLoaded += _browserURLloadEventHandler;

                    // Pick refresh gesture.
                    if (Properties.Settings.Default.UpdateOnBrowserClose)
                    {
                        _refreshGesture = RefreshGesture.BrowserClose;
                    }
                    else
                    {
                        _refreshGesture = RefreshGesture.URLChanged;
                    }
                }
                else
                {
                    _isBrowserAddInEnabled = false;
                }
            }
            catch (Exception e1)
            {
                Logging.LogException(e1, "error initializing viewer add in.");
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_Initialization, Utils.GetAppName(), e1.Message));
                initialized = false;
            }

            return initialized;
        }

        #endregion

        #region Fields

        private MindManagerViewer.IViewer _viewerAddIn;
        private MindManagerViewer.BrowserUrlLoadedEventHandler _browserURLloadEventHandler;
        private RefreshGesture _refreshGesture;
        /// <summary>
        /// Base URLs of the sites whose items were saved through a form. In BrowserClose mode they
        /// build up until the next blank page.
        /// </summary>
        private List<string> _modifiedSiteUrls = new List<string>();
        /// <summary>
        /// Previous URL seen by urlChanged, so form pages are detected when the browser navigates
        /// away from them.
        /// </summary>
        private string _lastUrl = "";
        private bool _isBrowserAddInEnabled = true;
        private readonly string _editFormName = "EditForm.aspx";
        private readonly string _newFormName = "NewForm.aspx";
        #endregion

        #region Methods

        /// <summary>
        /// A failing lookup is only logged and leaves _viewerAddIn null, which Initialize reads as
        /// the add-in being unavailable.
        /// </summary>
        private void getViewerAddIn(Application mmApp)
        {
            try
            {
                _viewerAddIn = mmApp.GetAddInByProgramId("Elnerex.Mm8Browser.AddIn") as MindManagerViewer.IViewer;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error callling GetAddInByProgramId for Mm8Browser.  Assuming the Browser MM AddIn is not installed.");
            }
        }

        /// <summary>
        /// Detaches the URL-loaded handler before dropping the add-in reference, so no more events
        /// reach this instance. Errors are only logged.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (_viewerAddIn != null)
                {
                    _viewerAddIn.BrowserUrlLoaded -= _browserURLloadEventHandler;
                }
                _browserURLloadEventHandler = null;
                _viewerAddIn = null;
            }
            catch (Exception e2)
            {
                Logging.LogException(e2, "Error cleaning up viewer add in");
            }
        }

        public bool IsBrowserAddInEnabled
        {
            get
            {
                return _isBrowserAddInEnabled;
            }
        }

        /// <summary>
        /// Runs for each page the viewer loads and passes the viewer's current URL to urlChanged.
        /// Exceptions are logged so they don't return into the add-in's event.
        /// </summary>
        private void viewerAddIn_BrowserUrlLoaded()
        {
            try
            {
                urlChanged(_viewerAddIn.BrowserURL);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error handling browser URL load.");
            }
        }

        /// <summary>
        /// Hook to determine when the embedded browser navigates to a new site.
        /// </summary>
        /// <param name="url"></param>
        private void urlChanged(string url)
        {
            // A blank page is treated as the browser closing, and refreshes only in the
            // BrowserClose mode. Site URLs collected in that mode are cleared after that refresh.
            if (url.Contains("about:blank"))
            {
                if (_refreshGesture == RefreshGesture.BrowserClose)
                {
                    updateQueryMapParts(_modifiedSiteUrls);
                    _modifiedSiteUrls.Clear();
                }
            }
            else
            {
                // If it Contains EditForm, we modified a topic and it's time to load that info.
                if (_lastUrl.Contains(_editFormName) || _lastUrl.Contains(_newFormName))
                {
                    // Stand alone topics have the URL of the item the form applies to.
                    if(_lastUrl.Contains(_editFormName))
                    {
                        updateStandAloneMapParts(_lastUrl);
                    }                    
                    // what site where we saving to? we're going to need to tell MM about the site so it can update it's map.
                    var baseUrl = "";
                    // The site URL is everything before "/Lists/": for example,
                    // site/Lists/Tasks/EditForm.aspx yields site. A form URL without "/Lists/"
                    // records no site, so only the stand-alone refresh can run for it.
                    if (_lastUrl.Contains("/Lists/"))
                    {
                        var startIndex = _lastUrl.IndexOf("/Lists/");
                        baseUrl = _lastUrl.Substring(0, startIndex);
                        _modifiedSiteUrls.Add(baseUrl);
                    }
                    if (_modifiedSiteUrls != null && _modifiedSiteUrls.Count > 0 && _refreshGesture == RefreshGesture.URLChanged)
                    {
                        updateQueryMapParts(_modifiedSiteUrls);
                        // Cleared after each save only in URLChanged mode; BrowserClose keeps the
                        // sites until the close.
                        _modifiedSiteUrls.Clear();
                    }
                }
            }
            // Stored after every branch, including blank pages, so the next call compares against
            // this URL.
            _lastUrl = url;
        }

        /// <summary>
        /// Refreshes the query-based parts of the active map for the given sites, then releases the
        /// document reference. When no document is active, nothing happens.
        /// </summary>
        private void updateQueryMapParts(List<string> siteUrls)
        {
            Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;
            if (activeDoc != null)
            {
                Commands.SyncManager.Instance.RefreshMap(activeDoc, true, siteUrls, false);
                ComUtilities.Release(activeDoc);
            }
        }

        /// <summary>
        /// Passes the edit form URL so the sync manager can refresh the stand-alone topics that
        /// belong to that item.
        /// </summary>
        private void updateStandAloneMapParts(string editUrl)
        {
            Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;
            if (activeDoc != null)
            {
                Commands.SyncManager.Instance.RefreshStandAloneTopics(activeDoc, true, editUrl);
                ComUtilities.Release(activeDoc);
            }
        }

        /// <summary>
        /// Logs any failure instead of throwing, including a string that Uri cannot parse. The Uri
        /// overload itself lets exceptions propagate.
        /// </summary>
        public void InvokeMMBrowser(string url)
        {
            try
            {
                Uri uri = new Uri(url);
                InvokeMMBrowser(uri);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error going to browser.");
            }
        }

        /// <summary>
        /// Looks up the viewer add-in again instead of using _viewerAddIn, opens its pane and loads
        /// the absolute URI. The lookup is released in finally even when opening fails.
        /// </summary>
        public void InvokeMMBrowser(Uri browserURI)
        {
            MindManagerViewer.IViewer viewer = null;
            try
            {
                // Get the MM Browser.
                viewer = (MindManagerViewer.IViewer)MMAppContext.Instance.MMApp.GetAddInByProgramId("Elnerex.Mm8Browser.AddIn");
                if (viewer != null)
                {
                    viewer.OpenViewerPane();
                    viewer.EditDocument(browserURI.AbsoluteUri);
                }
            }
            finally
            {
                ComUtilities.Release(viewer);
                viewer = null;
            }
        }

        #endregion
    }
}
