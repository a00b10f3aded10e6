/*
 * Hosts a viewer pane inside the host application and decides, for each hyperlink, URL or
 * attachment about to be opened, whether to cancel the default open and show it in that pane, send
 * it to an external program, or leave it to the host. The constructor builds the helpers.
 * Initialize then extracts icons, sets up the ribbon, creates the task pane with its form and
 * keyboard hook, and registers events; Dispose unregisters and releases all of these. Ribbon
 * commands set the shared OpeningType flag before calling Open, so the link-manager callback that
 * follows skips the viewer, and the callbacks reset the flag after acting. A click rebuilds
 * BrowserLinks from the selected topic, then navigates the form to the matching entry.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Drawing;
using System.Resources;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using MindManagerViewer.Log;

using Elnerex.MindManager.Interop;

using System.Threading;

namespace MindManagerViewer
{
	internal partial class ViewerComponent : IDisposable
	{
        /// <summary>
        /// MJC_SIGN_mjc, MJC_SIGN_dom, the folder and file signs and MJC_ACTION are matched as
        /// plain substrings against the lowercased URL in ShouldOpenUrl. A URL containing any of
        /// them anywhere is never routed into the viewer. Because the test is Contains and not a
        /// prefix test, the sign may sit in the path, the query or the fragment.
        /// </summary>
        private const string MJC_SIGN_mjc = "elnerex-link=1.0";
        private const string MJC_SIGN_dom = "dom=";
        private const string MJC_SIGN_FOLDER1 = "/link/#!folder";
        private const string MJC_SIGN_FOLDER2 = "/link#!folder";
        private const string MJC_SIGN_FILE1 = "/link/#!file";
        private const string MJC_SIGN_FILE2 = "/link#!file";
        private const string MJC_ACTION = "/action/task/";
        private const string MJC_SIGN_SIGN_dom = "dom=";
        private const string MAILTO_SIGN = "mailto";
        private const string MJ_SHEME_PREFIX = "mj-";

        /// <summary>
        /// The native thread id passed to Hooks.Start in AddBrowserPane. It ties the keyboard hook
        /// to the thread that creates the pane.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern int GetCurrentThreadId();

        #region Import MindManager Functions
        /// <summary>
        /// PostMessage is used by ViewerCatched to post a message to the host's main window after
        /// the pane visibility is toggled.
        /// </summary>
        [DllImport("user32.dll")]
        static extern Int32 PostMessage(Int32 hWnd, UInt32 message, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        public static extern System.IntPtr FindWindow(string lpClassName, string lpWindowName);

        [DllImport("user32.dll")]
        internal static extern bool GetCursorPos(out System.Drawing.Point lpPoint);

        [DllImport("user32.dll")]
        internal static extern UInt16 GetKeyState(Int16 nVirtKey);

        #endregion

        private delegate void KeyPressDelegate();

        /// <summary>
        /// The delegate type through which EnterCatched invokes ViewerForm.NavigateByPressingEnter
        /// with a null link.
        /// </summary>
        private delegate void NavigateDelegate(BrowserLink link);
      
       public const ushort KEY_DOWN_STATE = 0x80;

     
       #region Members

        public ViewerForm ViewerForm;
        /// <summary>
        /// The target of the most recent ProcessClick that found a match. ViewerForm_OnUrlLoading
        /// reads it to select that link in the combo box or to open it externally, and clears it
        /// once a link with a matching name is found. If no name matches, it stays set until a
        /// later load does match.
        /// </summary>
        private string _lastOpenedTarget;
        /// <summary>
        /// Rebuilt from the selected topic on every ProcessClick, so it only ever holds the links
        /// of the topic last clicked, with hyperlinks first and attachments after them.
        /// </summary>
        public BrowserLinksList BrowserLinks;
        private Elnerex.MindManager.Interop.Event _URLClikedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentClosedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentAddedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentOpenedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentSavedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentActivatedEvent = null;
        private Elnerex.MindManager.Interop.Event _documentDeactivatedEvent = null;
        private Elnerex.MindManager.Interop.Event _topicSelectedEvent = null;
        /// <summary>
        /// Null until AddBrowserPane succeeds. ShowViewer, ViewerCatched, the ribbon toggles and
        /// IsViewerPaneOpen all dereference it without a check, so they assume initialization went
        /// through.
        /// </summary>
        private Elnerex.MindManager.Interop.TaskPane _browserPane = null;
        private Elnerex.MindManager.Interop.Document _activeDocument = null;
        private Elnerex.MindManager.Interop.Topic _selectedTopic = null;
        private Hooks _hook = null;
        private ThreadsManager _threadsManager = null;
        private RibbonBarManager _ribbonBarManager = null;
        private ApplicationHelper _appHelper = null;
        private Elnerex.MindManager.Interop.LinkManager _linkManager = null;

        /// <summary>
        /// Holds the requested visibility of the pane. Initialize sets it to false before
        /// AddBrowserPane, so the pane starts hidden with only its tab shown, and ShowViewer keeps
        /// it in step with the pane.
        /// </summary>
        private bool _browserPaneVisible = false;
        /// <summary>
        /// Set only at the end of the managed branch of Dispose(bool). The public Dispose checks it
        /// so that a second call does not release the COM objects twice.
        /// </summary>
        private bool _isDisposed = false;
       #endregion

        /// <summary>
        /// A mutable holder for the open-externally flag, shared by reference between the ribbon
        /// commands, the attachment handlers and the link-manager callbacks. A command sets it to
        /// true just before it asks the host to open a link. The callback raised by that open sees
        /// the flag and does not cancel the open into the viewer.
        /// </summary>
        private class OpeningType
        {
            public bool OpenExernally
            {
                get
                {
                    return _openExernally;
                }
                set
                {
                    _openExernally = value;
                }
            }
            bool _openExernally = false;

        }
        /// <summary>
        /// A single instance for the whole component, so a flag set by one command stays visible to
        /// the next link-manager callback until that callback resets it.
        /// </summary>
        private OpeningType _openingType = new OpeningType();

        private partial class AttachmentSelectionHanlder : IDisposable
        {
            /// <summary>
            /// The zero-based slot of the attachment this handler opens. cmd_Click adds one when it
            /// indexes the topic's Attachments collection, matching the n + 1 used in
            /// TopicSelectedEvent_Fire to build the caption of that same slot.
            /// </summary>
            int _attachmentIndex = 0;
            ApplicationHelper _appHelper = null;
            Command _cmd = null;
            ViewerComponent _viewerComponent = null;

            public AttachmentSelectionHanlder(ApplicationHelper appHelper, ViewerComponent vc)
            {
                _appHelper = appHelper;
                _viewerComponent = vc;
            }

            /// <summary>
            /// Opens one attachment of the selected topic outside the viewer. It sets OpenExernally
            /// to true before OpenAttachment, so LinkManager_BeforeAttachmentOpened does not cancel
            /// the open. It then restores the earlier value instead of forcing false, because that
            /// callback may already have reset the flag.
            /// </summary>
            private void cmd_Click()
            {
                bool oldValue = _viewerComponent._openingType.OpenExernally;
                _viewerComponent._openingType.OpenExernally = true;
                // The selection is indexed by its own Count, which picks the last item of the
                // collection. If that item is not a Topic, the as-cast yields null and the next
                // line throws.
                Topic topic = (_appHelper.ActiveDocument.Selection[_appHelper.ActiveDocument.Selection.Count] as Topic);
                Attachment att = topic.Attachments[_attachmentIndex + 1];
                att.OpenAttachment(true);
                _viewerComponent._openingType.OpenExernally = oldValue;
            }




        }

        /// <summary>
        /// Cleared during the managed part of Dispose, before the helper objects are released.
        /// </summary>
        private IList<AttachmentSelectionHanlder> _attachmentSelectionHanlders = new List<AttachmentSelectionHanlder>();
     

		/// <summary>
		/// Default constructor for Extension
		/// </summary>
		/// <param name="application">A reference to this Elnerex.MindManager Applicaiton</param>
		public ViewerComponent(Object application)
		{
			// If any helper fails to build, Dispose runs on the half-built object and the
			// exception is rethrown. Dispose null-checks each helper, so the ones not yet created
			// are skipped.
			try
			{
                BrowserLinks = new BrowserLinksList();
				_threadsManager = new ThreadsManager();
				_appHelper = new ApplicationHelper(application);

                #region Testing
                // The link manager is kept so that Dispose can release this COM reference
                // explicitly.
                _linkManager = _appHelper.Application.LinkManager;
                #endregion 

				_ribbonBarManager = new RibbonBarManager(_appHelper);
			}
			catch
			{
				Dispose();
				throw;
			}
		}

        /// <summary>
        /// Release all resources upon uninitialization of this component
        /// </summary>
        public void Dispose()
        {
            // The guard makes repeated Dispose calls no-ops once the managed teardown has
            // finished. Finalization is suppressed only on that first successful pass.
            if (_isDisposed==false)
            {
                Dispose(true);
                // Take yourself off the Finalization queue 
                // to prevent finalization code for this object
                // from executing a second time.
                GC.SuppressFinalize(this);
            }
        }

        public void Initialize()
        {
            // The logging configuration is set first, so the log calls made during the rest of
            // initialization use it.
            Log4netLogger.configurationFileInfo = AllForms.GetConfigurationFileInfo();;
            try
            {
                //Extract icons to user local account temp folder.
                //Make sure the extracted image can be used as the
                //icon for the browser pane.
                ExtractIcons();

                // Order matters below. ExtractIcons sets the AllForms paths, including the icon
                // paths, that AddBrowserPane reads. The pane and its form must exist before
                // RegisterEvents, whose callbacks use ViewerForm and _browserPane.
                _browserPaneVisible = false;

                _ribbonBarManager.Initalize();

                RegistryOperations.RemoveDimensionsTempLinks();

                //And finally, add the browser pane and events.
                AddBrowserPane();
                RegisterEvents();
                Logger.Info("Initialization is complete.");
            }
            catch (InitializeException e)
            {
                // ExtractIcons turns its failures into InitializeException. Here that leads to a
                // full teardown through Dispose(true) rather than an exception passing out of
                // Initialize.
                string msg = e.Message;

                this.Dispose(true);
            }
        }
        	/// <summary>
		/// Release all resources. Called by Dispose and destructor.
		/// </summary>
        /// <param name="disposing"> wheter the runtime is disposing this instance or not</param>
		private void Dispose(bool disposing)
		{
            // With disposing false (the finalizer path), only the references are set to null at
            // the end. None of the COM objects, the hook or the form are touched from the
            // finalizer.
            Logger.Info("Starting dispose....");
            
            //Dispose of all underlying resources.
            //Use the disposing parameter to make sure that both 
            //explicit Dispose and the destructor properly dispose of
            //objects allocated that were not allocated on an unmanaged heap.
            Logger.Info("Dispose - Enter.");
            if( disposing ) 
			{
               Logger.Info("Clearing Managed resources - Begin.");
                // Clean up any managed resources
                // WARNING: Managed references (including event handlers) should only
                // be cleaned up when the Dispose method call is initiated by the
                // consumer.

                Logger.Info("Registry settings saved.");
                // Events are released first, so no host callback runs into the objects being torn
                // down below.
                ReleaseEvents();
                _attachmentSelectionHanlders?.Clear();
                Logger.Info("Event handlers removed.");

                //Dispose of thread manager
                if (_threadsManager != null)
                {
                    _threadsManager.Dispose();
                }

                if (_linkManager != null)
                {
                    Utility.Release(_linkManager);
                }

                //Dispose of ribbon bar manager
                if (_ribbonBarManager != null)
                {
                    _ribbonBarManager.Dispose();
                }
                //Dispose of Application Helper
                if (_appHelper != null)
                {
                    _appHelper.Dispose();
                }

                //Dispose of keyboard hook
                if (_hook != null)
                {
                    // The hook is stopped before its handlers are removed, so no key event arrives
                    // while the subscriptions are half gone. Removing with a new delegate works
                    // because delegate removal matches on target and method.
                    _hook.Stop();
                    _hook.EnterEvent -= new Hooks.HookEventHandler(EnterCatched);
                    _hook.ViewerEvent -= new Hooks.HookEventHandler(ViewerCatched);
                    _hook.PasteEvent -= new Hooks.HookEventHandler(PasteCatched);
                    _hook.CopyEvent -= new Hooks.HookEventHandler(CopyCatched);
                    _hook.CutEvent -= new Hooks.HookEventHandler(CutCatched);
                    _hook.UndoEvent -= new Hooks.HookEventHandler(UndoCatched);
                    _hook.BrowserKeyEvent -= new Hooks.BrowserKeyPassThroughtEventHandler(BrowserKeyCatched);
                    Logger.Info("Hook stopped.");
                }


                //Dispose of viewer component
                if (ViewerForm != null)
                {
                    // Browsing stops before the handlers are removed and the form is disposed, so
                    // no navigation callback arrives on a disposed form.
                    ViewerForm.StopBrowsing();
                    Logger.Info("Browser stopped.");
                    ViewerForm.Resize -= new EventHandler(ViewerForm.BrowserForm_Resize);
                    ViewerForm.RemoveGrabURLClickEventHandler(new EventHandler(GrabUrlClick));
                    Logger.Info("Browser event handlers removed.");
                    ViewerForm.Dispose();
                    Logger.Info("Browser disposed.");
                }

                //Remove browser pane and all buttons and tabs on it.
                if (_browserPane != null)
                {
                    // Deleting the pane removes it from the host UI. The Release that follows
                    // frees this component's COM reference to it.
                    _browserPane.Delete();
                }
                Logger.Info("Buttons and Tabs deleted.");

                //Release every COM object.
                Utility.Release(_browserPane);
                // Each event object and cached document or topic reference is released here.
                // Release is called even when a field is null; the null-check is left to
                // Utility.Release.
                Utility.Release(_URLClikedEvent);
                Utility.Release(_documentActivatedEvent);
                Utility.Release(_documentAddedEvent);
                Utility.Release(_documentClosedEvent);
                Utility.Release(_documentOpenedEvent);
                Utility.Release(_documentSavedEvent);
                Utility.Release(_documentDeactivatedEvent);
                Utility.Release(_topicSelectedEvent);
                Utility.Release(_activeDocument);
                Utility.Release(_selectedTopic);
                // Set before the temp folder is deleted, so a failed delete still counts as a
                // finished dispose.
                _isDisposed = true;

                Logger.Info("Components are resealed.");


                // The whole viewer temp folder, with the Polling and NewSaves subfolders and the
                // extracted icons, is removed recursively. A failure such as a file still locked
                // is swallowed, so shutdown continues.
                try
                {
                    //Delete all created files in temp folder
                    if (Directory.Exists(AllForms.TEMPFOLDER))
                    {
                        Directory.Delete(AllForms.TEMPFOLDER, true);
                    }
                }
                catch (Exception e)
                {
                    string msg = e.Message;
                }

                Logger.Info("Clearing Managed resources - End.");
            }


            //Clear our references
            Logger.Info("Clearing Non-Managed resources. - Begin");

            // These lines run on both the Dispose and the finalizer path and only drop references.
            // After them any member that dereferences a field, such as ShowViewer, fails with
            // NullReferenceException.
            ViewerForm = null;
            _browserPane = null;
            _URLClikedEvent = null;
            _documentActivatedEvent = null;
            _documentAddedEvent = null;
            _documentClosedEvent = null;
            _documentOpenedEvent = null;
            _documentSavedEvent = null;
            _documentDeactivatedEvent = null;
            _topicSelectedEvent = null;
            _activeDocument = null;
            _selectedTopic = null;
            _hook = null;
            _threadsManager = null;
            _linkManager = null;
            _ribbonBarManager = null;
            _appHelper = null;

            Logger.Info("Clearing Non-Managed resources. - End");
            Logger.Info("Ending dispose....");
        }

        /// <summary>
        /// Creates the form that AddBrowserPane embeds in the task pane. Its data directory is a
        /// WebView2Pane folder under the host's local directory, and its grab-URL event is routed
        /// to GrabUrlClick, which Dispose later removes with a matching delegate.
        /// </summary>
        private void CreateBrowserForm()
        {
            ViewerForm = new ViewerForm();
            ViewerForm.DataDirectory = _appHelper.Application.GetPath(Elnerex.MindManager.Interop.MmDirectory.mmDirectoryLocal) + @"\WebView2Pane";
            ViewerForm.Resize += new EventHandler(this.ViewerForm.BrowserForm_Resize);
            ViewerForm.AddGrabURLClickEventHandler(new EventHandler(GrabUrlClick));
        }
        
        /// <summary>
        /// Select topic event
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void TopicSelectedEvent_Fire(int eventFlag,
                                              Elnerex.MindManager.Interop.MmEventTime time,
                                              object pSource, 
                                              ref object pExtra)
        {
            //App activation from ribbon Open link setting

            _ribbonBarManager.CommandOpenHyperlinkExternally.VisibleInDynamicMenu 
                = _ribbonBarManager.AutoViewHyperlinks;

            string openInMMMsg = Utility.GetResourceString("OpenAttachmentOutsideMM");

            // PrimaryTopic is read from the document in pSource. A pSource that is not a Document
            // makes doc null and this method throws.
            Document doc = pSource as Document;
            Selection selection = doc.Selection;
            Topic selectedTopic = selection.PrimaryTopic;
            //CAN'T NOT USE SelectedTopic because sometime SelectedTopic is different from the first item in Selection list, and also the pExtra parameters cannot be recorded to support ctrl + tab

            if (selectedTopic != null)
            {
                Attachments topicAttachemts = selectedTopic.Attachments;

              
                // Example: with four command slots and a topic holding two attachments, slots 0
                // and 1 get captions from attachments 1 and 2 of the one-based collection, and
                // slots 2 and 3 are hidden. When no topic is selected, the slots keep their
                // previous state.
                for(int n=0;n<_ribbonBarManager.CommandsOpenAttachmentExternally.Count;n++)
                {
                    if (n < topicAttachemts.Count && _ribbonBarManager.AutoViewAttachments)
                    {
                        _ribbonBarManager.CommandsOpenAttachmentExternally[n].VisibleInDynamicMenu = true;
                        _ribbonBarManager.CommandsOpenAttachmentExternally[n].Caption = openInMMMsg + " : " + topicAttachemts[n + 1].FileName;
                        _ribbonBarManager.CommandsOpenAttachmentExternally[n].ToolTip = _ribbonBarManager.CommandsOpenAttachmentExternally[n].Caption;
                    }
                    else
                        _ribbonBarManager.CommandsOpenAttachmentExternally[n].VisibleInDynamicMenu= false;
                }
                // The attachments collection, topic, selection and source document are all
                // released here, because this handler is their last user.
                Utility.Release(topicAttachemts);
             }
            Utility.Release(selectedTopic);
            Utility.Release(selection);
            Utility.Release(pSource);
        }

        public static bool IsLocalFilePath(string url)
        {
            if (string.IsNullOrEmpty(url)) return false;
            return url.StartsWith("file:///", StringComparison.OrdinalIgnoreCase) ||
                   url.StartsWith("file://", StringComparison.OrdinalIgnoreCase) ||
                   url.StartsWith(@"\\") ||  // UNC path
                   (url.Length >= 2 && url[1] == ':') ||  // Windows absolute path (C:\)
                   url.StartsWith("..\\") || url.StartsWith("../");  // Relative path
        }

        /// <summary>
        /// Lowercases the URL and cuts it at the first '#' or '?', whichever comes first, then
        /// checks for a .pdf ending. For example, "C:/Doc.PDF?x=1#page=3" becomes "c:/doc.pdf" and
        /// passes, while "a.pdf.txt" fails.
        /// </summary>
        public static bool IsPdfDocument(string url)
        {
            if (string.IsNullOrEmpty(url)) return false;

            // Remove any fragments or query strings to check the actual file extension
            string cleanUrl = url.ToLower();
            int fragmentIndex = cleanUrl.IndexOf('#');
            int queryIndex = cleanUrl.IndexOf('?');

            int endIndex = cleanUrl.Length;
            if (fragmentIndex > -1) endIndex = Math.Min(endIndex, fragmentIndex);
            if (queryIndex > -1) endIndex = Math.Min(endIndex, queryIndex);

            string filePart = cleanUrl.Substring(0, endIndex);

            return filePart.EndsWith(".pdf");
        }

        /// <summary>
        /// Case-insensitive and position-free: "#page=" anywhere in the string counts, even when it
        /// does not come first in the fragment.
        /// </summary>
        public static bool HasPageFragment(string url)
        {
            if (string.IsNullOrEmpty(url)) return false;
            return url.ToLower().Contains("#page=");
        }

        /// <summary>
        /// Used by the hyperlink callback to pick links that OpenPdfWithPageNumber can open at a
        /// page. The input must pass all three tests at once.
        /// </summary>
        private bool IsLocalPdfWithPageFragment(string url)
        {
            if (string.IsNullOrEmpty(url)) return false;
            return IsLocalFilePath(url) && IsPdfDocument(url) && HasPageFragment(url);
        }

        /// <summary>
        /// Check if URL is a cloud-stored PDF (SharePoint, OneDrive, etc.)
        /// These require special cache-busting handling to ensure fresh downloads
        /// </summary>
        private bool IsCloudPdfUrl(string url)
        {
            // Two separate routes count as cloud. The first is any URL containing one of the
            // listed storage host names, whatever its extension. The second is any https URL whose
            // path, before '?' or '#', ends in .pdf.
            if (string.IsNullOrEmpty(url)) return false;
            string lowerUrl = url.ToLower();

            // Check for known cloud storage domains
            bool isCloudStorage = lowerUrl.Contains("sharepoint.com") ||
                                  lowerUrl.Contains("onedrive.live.com") ||
                                  lowerUrl.Contains("onedrive.com") ||
                                  lowerUrl.Contains("1drv.ms");

            // Also treat any HTTPS URL with .pdf as potential cloud PDF
            bool isHttpsPdf = lowerUrl.StartsWith("https://") && IsPdfDocument(url);

            return isCloudStorage || isHttpsPdf;
        }

        /// <summary>
        /// Check if URL is a cloud-stored PDF with page fragment
        /// </summary>
        private bool IsCloudPdfWithPageFragment(string url)
        {
            if (string.IsNullOrEmpty(url)) return false;
            // Because IsPdfDocument is also required here, a storage-host URL without a .pdf path
            // does not qualify even when it has "#page=".
            return IsCloudPdfUrl(url) && IsPdfDocument(url) && HasPageFragment(url);
        }

        /// <summary>
        /// Open a cloud PDF with external viewer and add cache-busting to ensure fresh download
        /// </summary>
        private bool OpenCloudPdfWithPageFragment(string url)
        {
            // Spaces are escaped as %20 so that the shell receives a single URL. Without a
            // fragment the URL is started unchanged. With one, a millisecond-timestamp query
            // parameter is inserted before the fragment, so each open asks for a different URL and
            // the fragment still comes last.
            try
            {
                // Clean up the URL - remove extra spaces
                string cleanUrl = url.Replace(" ", "%20");

                // Extract page fragment if present
                int fragmentIndex = cleanUrl.IndexOf('#');
                if (fragmentIndex == -1)
                {
                    // No fragment, just open the URL
                    System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo()
                    {
                        FileName = cleanUrl,
                        UseShellExecute = true
                    });
                    return true;
                }

                string baseUrl = cleanUrl.Substring(0, fragmentIndex);
                string fragment = cleanUrl.Substring(fragmentIndex);

                // Add cache-busting parameter to ensure fresh download
                long timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
                string separator = baseUrl.Contains("?") ? "&" : "?";
                string urlWithCacheBust = $"{baseUrl}{separator}_t={timestamp}{fragment}";

                System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo()
                {
                    FileName = urlWithCacheBust,
                    UseShellExecute = true
                };

                System.Diagnostics.Process.Start(psi);
                return true;
            }
            catch (Exception)
            {
                // Any failure to start the process is reported as false. The caller then leaves
                // pCancel set, without having opened anything.
                return false;
            }
        }

        /// <summary>
        /// Reads the run of digits right after "#page=", found case-insensitively, and stops at the
        /// first non-digit. For example, "a.pdf#page=12&amp;zoom=50" gives 12. It returns -1 when
        /// the marker is missing, when no digit follows it ("#page=x"), or when the number
        /// overflows int, because the catch absorbs the OverflowException from int.Parse. A null
        /// url also ends in that catch and returns -1.
        /// </summary>
        public static int ExtractPageNumberFromUrl(string url)
        {
            try
            {
                int index = url.ToLower().IndexOf("#page=");
                if (index > -1)
                {
                    string pageStr = url.Substring(index + 6);
                    // Remove any additional fragments
                    string pageNum = "";
                    foreach (char c in pageStr)
                    {
                        if (char.IsDigit(c))
                            pageNum += c;
                        else
                            break;
                    }
                    if (!string.IsNullOrEmpty(pageNum))
                        return int.Parse(pageNum);
                }
            }
            catch { }
            return -1;
        }

        private static string GetCleanFilePathFromUrl(string url)
        {
            string filePath = url;
            if (filePath.StartsWith("file:///", StringComparison.OrdinalIgnoreCase))
                filePath = filePath.Substring(8);
            else if (filePath.StartsWith("file://", StringComparison.OrdinalIgnoreCase))
                filePath = filePath.Substring(7);

            // Remove fragment
            int fragmentIndex = filePath.IndexOf('#');
            if (fragmentIndex > -1)
                filePath = filePath.Substring(0, fragmentIndex);

            // URL decode and convert slashes
            filePath = Uri.UnescapeDataString(filePath);
            filePath = filePath.Replace('/', '\\');

            return filePath;
        }

        /// <summary>
        /// Looks for a PDF reader in three stages and returns the first path that exists on disk:
        /// the fixed install locations in the order listed, then the App Paths registry entry, then
        /// the open command of the ProgID registered for .pdf. It returns null when every stage
        /// fails. Registry errors are written to the trace and do not stop the search.
        /// </summary>
        private static string FindAdobeReaderPath()
        {
            try
            {
                // Try common Adobe Reader paths first
                string[] possiblePaths = new string[]
                {
                    @"C:\Program Files\Adobe\Acrobat DC\Acrobat\Acrobat.exe",
                    @"C:\Program Files (x86)\Adobe\Acrobat DC\Acrobat\Acrobat.exe",
                    @"C:\Program Files\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe",
                    @"C:\Program Files (x86)\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe",
                    @"C:\Program Files\Adobe\Acrobat Reader DC\Reader\AcroCEF\RdrCEF.exe",
                    @"C:\Program Files (x86)\Adobe\Acrobat Reader DC\Reader\AcroCEF\RdrCEF.exe",
                    @"C:\Program Files\Adobe\Acrobat Reader\Reader\AcroRd32.exe",
                    @"C:\Program Files (x86)\Adobe\Acrobat Reader\Reader\AcroRd32.exe",
                    @"C:\Program Files\Adobe\Reader 11.0\Reader\AcroRd32.exe",
                    @"C:\Program Files (x86)\Adobe\Reader 11.0\Reader\AcroRd32.exe",
                    @"C:\Program Files\Adobe\Reader 10.0\Reader\AcroRd32.exe",
                    @"C:\Program Files (x86)\Adobe\Reader 10.0\Reader\AcroRd32.exe"
                };

                // The first existing entry wins, so the Acrobat DC paths are preferred over the
                // Reader paths, and within each pair the 64-bit Program Files folder is tried
                // first.
                foreach (string path in possiblePaths)
                {
                    if (System.IO.File.Exists(path))
                    {
                        System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Found Adobe at: " + path);
                        return path;
                    }
                }

                // Check registry for Adobe (64-bit)
                try
                {
                    using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\AcroRd32.exe"))
                    {
                        if (key != null)
                        {
                            // GetValue("") reads the key's default value, which holds the full
                            // executable path for an App Paths entry.
                            string path = key.GetValue("") as string;
                            if (!string.IsNullOrEmpty(path) && System.IO.File.Exists(path))
                            {
                                System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Found Adobe via registry: " + path);
                                return path;
                            }
                        }
                    }
                }
                catch { }

                // Check file associations
                try
                {
                    using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(".pdf"))
                    {
                        if (key != null)
                        {
                            // The default value of HKCR\.pdf is the ProgID. Its shell\open\command
                            // default value holds the command line that launches the associated
                            // handler.
                            string progId = key.GetValue("") as string;
                            System.Diagnostics.Trace.WriteLine("[PDF DETECTION] .pdf ProgID: " + progId);

                            if (!string.IsNullOrEmpty(progId))
                            {
                                using (Microsoft.Win32.RegistryKey cmdKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progId + @"\shell\open\command"))
                                {
                                    if (cmdKey != null)
                                    {
                                        string cmd = cmdKey.GetValue("") as string;
                                        System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Command: " + cmd);

                                        if (!string.IsNullOrEmpty(cmd))
                                        {
                                            // Extract path from command
                                            string path = cmd.Trim();
                                            // A quoted command takes the text between the first
                                            // pair of quotes. For example, "\"C:\Apps\view.exe\"
                                            // \"%1\"" gives C:\Apps\view.exe. An unquoted command
                                            // is cut at the first space, so "C:\view.exe %1" gives
                                            // C:\view.exe.
                                            if (path.StartsWith("\""))
                                            {
                                                int closeQuote = path.IndexOf('"', 1);
                                                if (closeQuote > 0)
                                                    path = path.Substring(1, closeQuote - 1);
                                            }
                                            else
                                            {
                                                int space = path.IndexOf(' ');
                                                if (space > 0)
                                                    path = path.Substring(0, space);
                                            }

                                            System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Extracted path: " + path);
                                            System.Diagnostics.Trace.WriteLine($"[PDF DETECTION] File exists: {System.IO.File.Exists(path)}");
                                            System.Diagnostics.Trace.WriteLine($"[PDF DETECTION] Contains acrobat/reader: {path.ToLower().Contains("acrobat") || path.ToLower().Contains("reader")}");

                                            // Whichever branch is taken, an existing handler path
                                            // is returned. The name test only changes the trace
                                            // message.
                                            if (System.IO.File.Exists(path))
                                            {
                                                // Accept ANY valid PDF handler, not just Adobe
                                                // This allows Microsoft Edge, Chrome, or other PDF viewers to work
                                                if (path.ToLower().Contains("acrobat") || path.ToLower().Contains("reader"))
                                                {
                                                    System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Found Adobe PDF handler: " + path);
                                                    return path;
                                                }
                                                else
                                                {
                                                    // Accept non-Adobe PDF handlers (Microsoft Edge, Chrome, etc.)
                                                    System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Found non-Adobe PDF handler: " + path);
                                                    return path; // Accept any PDF viewer
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception regEx)
                {
                    System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Registry check error: " + regEx.Message);
                }

                System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Adobe Reader not found on system");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("[PDF DETECTION] Error: " + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Opens a local PDF at a given page, trying in turn the reader found by
        /// FindAdobeReaderPath with its /A "page=N" argument, then the Edge executable with a #page
        /// fragment, and finally the shell default with no page. It returns true once a process has
        /// been started and false if any step throws.
        /// </summary>
        public static bool OpenPdfWithPageNumber(string url, int pageNumber)
        {
            try
            {
                // Quote characters are removed after decoding, because the path is later placed
                // inside double quotes on a command line.
                string filePath = GetCleanFilePathFromUrl(url);
                // Quotes are not valid in Windows paths; drop them so they cannot break out of the quoted argument
                filePath = filePath.Replace("\"", string.Empty);

                System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] Opening {filePath} on page {pageNumber}");

                // Try Adobe Reader first - it supports the /A "page=N" parameter
                string adobePath = FindAdobeReaderPath();
                if (!string.IsNullOrEmpty(adobePath) && System.IO.File.Exists(adobePath))
                {
                    string arguments;
                    // Page 1 also gets /n, so that request goes to a new reader instance. Other
                    // pages pass only the page action, for example /A "page=5" "C:\docs\a.pdf".
                    if (pageNumber == 1)
                    {
                        arguments = "/n /A \"page=1\" \"" + filePath + "\"";
                    }
                    else
                    {
                        arguments = $"/A \"page={pageNumber}\" \"{filePath}\"";
                    }

                    System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo()
                    {
                        FileName = adobePath,
                        Arguments = arguments,
                        UseShellExecute = true
                    };

                    System.Diagnostics.Process.Start(psi);
                    System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] ✓ Opened with Adobe Reader on page {pageNumber}");
                    return true;
                }

                // Fallback: Try to open with Microsoft Edge
                System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] Adobe not found, trying Microsoft Edge...");

                // Check the 32-bit Edge path first, then the 64-bit one
                string edgePath = @"C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe";
                if (!System.IO.File.Exists(edgePath))
                {
                    edgePath = @"C:\Program Files\Microsoft\Edge\Application\msedge.exe";
                    System.Diagnostics.Trace.WriteLine("[EXTERNAL PDF] Trying 64-bit Edge path: " + edgePath);
                }

                if (System.IO.File.Exists(edgePath))
                {
                    // For page 1, add a cache-busting parameter with timestamp to force fresh load
                    long timestamp = System.DateTimeOffset.Now.ToUnixTimeMilliseconds();
                    string edgeUrl;
                    if (pageNumber == 1)
                    {
                        edgeUrl = $"file:///{filePath.Replace('\\', '/')}?t={timestamp}#page={pageNumber}";
                    }
                    else
                    {
                        edgeUrl = $"file:///{filePath.Replace('\\', '/')}#page={pageNumber}";
                    }

                    System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo()
                    {
                        FileName = edgePath,
                        Arguments = $"\"--new-window\" \"{edgeUrl}\"",
                        UseShellExecute = true
                    };

                    System.Diagnostics.Process.Start(psi);
                    System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] ✓ Opened in Edge with fragment: {edgeUrl}");
                    return true;
                }

                // Last resort: open with default app (won't support page number)
                System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] ⚠ No PDF viewer with page support found, using default app");
                System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] ⚠ Page navigation may not work - opens on page 1");
                // The cleaned path is passed on its own, so the page number is lost on this route.
                System.Diagnostics.Process.Start(filePath);
                return true;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[EXTERNAL PDF] ✗ Error: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Decides the fate of a hyperlink the host is about to open. Links already cancelled, or
        /// carrying arguments, are left untouched and the flag is not reset. mailto links go back
        /// to the host. Viewer-eligible links are cancelled and shown in the pane unless the
        /// open-externally flag is set. In the remaining cases only local or cloud PDFs with a page
        /// fragment are intercepted and opened externally at that page.
        /// </summary>
        private void LinkManager_BeforeHyperlinkOpened(Elnerex.MindManager.Interop.Document pDocument, Elnerex.MindManager.Interop.Topic pTopic, Elnerex.MindManager.Interop.Hyperlink pHyperlink, ref bool pCancel)
        {
            try
            {
                System.Diagnostics.Trace.WriteLine($"[BROWSER] LinkManager_BeforeHyperlinkOpened - Entry: pCancel={pCancel}, URL={pHyperlink?.Address}, Args={pHyperlink?.Arguments}");

                // If another handler (e.g., App Studio) has cancelled, do NOT process the click in Viewer
                bool hasArgs = !string.IsNullOrEmpty(pHyperlink?.Arguments);
                // An earlier handler's cancel, or custom arguments on the link, both make this
                // handler step aside before it reads or changes the open-externally flag.
                if (pCancel || hasArgs)
                {
                    if (hasArgs)
                    {
                        System.Diagnostics.Trace.WriteLine("[BROWSER] Hyperlink has custom arguments - deferring to App Studio handler");
                        return;
                    }

                    System.Diagnostics.Trace.WriteLine("[BROWSER] Event already cancelled - exiting");
                    return;
                }

                System.Diagnostics.Trace.WriteLine("Hyperlink clicked");
                // Address may be null, so the comparison runs on an empty string instead of
                // throwing.
                string addrLower = pHyperlink.Address?.ToLower() ?? string.Empty;
                if (addrLower.StartsWith("mailto:"))
                {
                    _openingType.OpenExernally = false;
                    return;
                }

                // ShouldOpenUrl runs with the ribbon option included, so with auto-view off this
                // branch is skipped and control goes to the else-if below.
                if (this.ShouldOpenUrl(pHyperlink.Address, true))
                {
                    if (!_openingType.OpenExernally)
                    {
                        System.Diagnostics.Trace.WriteLine("[BROWSER] Processing hyperlink in browser");
                        // Cancelling stops the host from opening the link itself. ProcessClick
                        // then rebuilds the topic's links and navigates the pane to the one whose
                        // name matches this absolute address.
                        pCancel = true;
                        string linkTarget = GetHyperlinkAbsoluteAddress(pHyperlink);
                        ProcessClick(pTopic, linkTarget, BrowserLinkType.HyperLink, true);
                    }
                    // Check for PDF with page fragment
                    else
                    {
                        // Special handling for PDF with page fragments
                        string linkTarget = GetHyperlinkAbsoluteAddress(pHyperlink);
                        if (IsLocalPdfWithPageFragment(linkTarget))
                        {
                            int pageNum = ExtractPageNumberFromUrl(linkTarget);
                            if (pageNum > 0)
                            {
                                bool opened = OpenPdfWithPageNumber(linkTarget, pageNum);
                                if (opened)
                                {
                                    pCancel = true;
                                    _openingType.OpenExernally = false;
                                    return;
                                }
                            }
                        }
                    }
                }
                else if (!_ribbonBarManager.AutoViewHyperlinks && !string.IsNullOrEmpty(pHyperlink.Address))
                {
                    // Special handling for PDF with page fragments
                    string linkTarget = GetHyperlinkAbsoluteAddress(pHyperlink);
                    if (IsLocalPdfWithPageFragment(linkTarget))
                    {
                        int pageNum = ExtractPageNumberFromUrl(linkTarget);
                        if (pageNum > 0)
                        {
                            pCancel = true;
                            bool opened = OpenPdfWithPageNumber(linkTarget, pageNum);
                            if (opened)
                            {
                                _openingType.OpenExernally = false;
                                return;  // Successfully opened with page number
                            }
                        }
                    }
                    // Also handle cloud PDFs (SharePoint, OneDrive, etc.)
                    else if (IsCloudPdfWithPageFragment(linkTarget))
                    {
                        pCancel = true;
                        bool opened = OpenCloudPdfWithPageFragment(linkTarget);
                        if (opened)
                        {
                            _openingType.OpenExernally = false;
                            return;  // Successfully opened cloud PDF with cache-busting
                        }
                    }
                }
                // Reached on every path that did not return early. It ends the one-shot effect of
                // a command that set the flag before opening.
                _openingType.OpenExernally = false;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("[BROWSER] Exception in LinkManager_BeforeHyperlinkOpened: " + ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when all of these hold: Ctrl is not held, auto-view of hyperlinks is
        /// on (checked only when checkBrowserOption is true), the URL is not empty, and none of the
        /// exclusion tests match. Holding Ctrl therefore always keeps a link out of the viewer. The
        /// ribbon command that opens in the viewer passes false, so it works even with auto-view
        /// turned off.
        /// </summary>
        private bool ShouldOpenUrl(string url,bool checkBrowserOption)
        {
            bool shouldOpen = false;
            bool autoViewOff = checkBrowserOption && !_ribbonBarManager.AutoViewHyperlinks;
            if (((System.Windows.Forms.Control.ModifierKeys & System.Windows.Forms.Keys.Control) == 0) && !autoViewOff)
            {
                if (!string.IsNullOrEmpty(url))
                {
                    string lowerUrlValue = url.ToLower();
                    
                    
                    string schemeTag=string.Empty;
                    int segmentIndex=lowerUrlValue.IndexOf("://");
                    if (segmentIndex > 0)
                    {
                        schemeTag = lowerUrlValue.Substring(0, segmentIndex);                    
                    }

                    bool hasSignInUrl = lowerUrlValue.Contains(MJC_SIGN_mjc)
                        || lowerUrlValue.Contains(MJC_SIGN_dom);
                    bool isMindManagerLink = lowerUrlValue.Contains(MJC_SIGN_FOLDER1)
                        || lowerUrlValue.Contains(MJC_SIGN_FOLDER2)
                        || lowerUrlValue.Contains(MJC_SIGN_FILE1)
                        || lowerUrlValue.Contains(MJC_SIGN_FILE2);
                    bool hasActionUrl = lowerUrlValue.Contains(MJC_ACTION);
                    // These three are extension tests on the lowercased URL. The cloud-share and
                    // remote-map tests that follow are asked of the host application and get the
                    // original, unlowered URL.
                    bool isMindManagerDocType = lowerUrlValue.IsMindManagerDocType();
                    bool isOpenExternalDocType = lowerUrlValue.IsOpenExternalDocType();
                    bool isOfficeDocUrl = lowerUrlValue.IsOfficeDocUrl();
                    bool isCloudShareLink = IsCloudShareLink(url);
                    bool isRemoteMapLink = IsRemoteMapLink(url);
                    bool isMj = schemeTag.StartsWith(MJ_SHEME_PREFIX);
                    bool isMailtoLink = schemeTag.StartsWith(MAILTO_SIGN);

                    if (!(hasSignInUrl
                        || isMindManagerLink
                        || hasActionUrl
                        || isMindManagerDocType
                        || isOpenExternalDocType
                        || isOfficeDocUrl
                        || isCloudShareLink
                        || isRemoteMapLink
                        || isMj
                        || isMailtoLink
                        ))
                    {
                        shouldOpen = true;
                    }
                }
            }

            return shouldOpen;
        }

        /// <summary>
        /// Check the link really is a cloud share Url or not
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        private bool IsCloudShareLink(string url)
        {
            // Asks the host application's utilities whether the URL is a cloud share link.
            return _appHelper.Application.Utilities.IsCloudShareLink(url);
        }

        private bool IsRemoteMapLink(string url)
        {
            // Asks the host's remote-places manager whether the URL points to a remote map.
            return _appHelper.Application.RemotePlacesManager.IsRemoteMapUrl(url);
        }

        /// <summary>
        /// Link Manager event name="BeforeUrlOpened". Function is called when url is opened
        /// function called after double clicking url
        /// including URL Hyperlink
        /// </summary>
        /// <param name="url"></param>
        /// <param name="pCancel"></param>
        private void LinkManager_BeforeUrlOpened(string url, ref bool pCancel)
        {
            // Handles URL opens that have no topic hyperlink behind them. A viewer-eligible URL
            // that is not flagged for external opening is cancelled and shown through ViewDocument
            // as a single-link list. _selectedTopic is cleared first, so a later poll does not
            // pick up links from an unrelated topic.
            try
            {
                System.Diagnostics.Trace.WriteLine($"[BROWSER] LinkManager_BeforeUrlOpened - Entry: pCancel={pCancel}, URL={url}");

                if (pCancel)
                {
                    System.Diagnostics.Trace.WriteLine("[BROWSER] URL event already cancelled - exiting");
                    return;
                }

                System.Diagnostics.Trace.WriteLine("Url opened");
                if (ShouldOpenUrl(url,true))
                {
                    if (!_openingType.OpenExernally)
                    {
                        pCancel = true;
                        _selectedTopic = null;
                        ViewDocument(url);
                    }
                }
                // This reset runs on every path except the early return for an already-cancelled
                // event and an exception.
                _openingType.OpenExernally = false;//always reset open externally flag to false
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("[BROWSER] Exception in LinkManager_BeforeUrlOpened: " + ex.Message);
            }
        }

        /// <summary>
        /// LinkManager event. function called before attachements opened.
        /// </summary>
        /// <param name="pDocument"></param>
        /// <param name="pTopic"></param>
        /// <param name="pAttachment"></param>
        /// <param name="pCancel"></param>
        private void LinkManager_BeforeAttachmentOpened(Elnerex.MindManager.Interop.Document pDocument, Elnerex.MindManager.Interop.Topic pTopic, Elnerex.MindManager.Interop.Attachment pAttachment, ref bool pCancel)
        {
            // Intercepts an attachment open only when Ctrl is not held, auto-view of attachments
            // is on, the file is not of the host's own document type and not of a type marked for
            // external opening, and the flag is false. The attachment's Guid goes to ProcessClick,
            // so among attachments with the same name the right one is chosen.
            try
            {
                System.Diagnostics.Trace.WriteLine($"[BROWSER] LinkManager_BeforeAttachmentOpened - Entry: pCancel={pCancel}, File={pAttachment?.FileName}");

                if (pCancel)
                {
                    System.Diagnostics.Trace.WriteLine("[BROWSER] Attachment event already cancelled - exiting");
                    return;
                }

                if (((System.Windows.Forms.Control.ModifierKeys & System.Windows.Forms.Keys.Control) == 0)
                    && _ribbonBarManager.AutoViewAttachments
                    && pAttachment.FileName.GetFileType() != DocType.MindManagerDocument
                    && !pAttachment.FileName.IsOpenExternalDocType())
                {
                    if (!_openingType.OpenExernally)
                    {
                        pCancel = true;
                        ProcessClick(pTopic, pAttachment.FileName, BrowserLinkType.Attachment, true, pAttachment.Guid);
                    }
                }
                _openingType.OpenExernally = false;//always reset to false
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("[BROWSER] Exception in LinkManager_BeforeAttachmentOpened: " + ex.Message);
            }
        }
        /// <summary>
        /// Process hyperlink or attachment ctrl + tab
        /// </summary>
        /// <param name="pTopic"></param>
        /// <param name="target"></param>
        /// <param name="type"></param>
        /// <param name="checkBrowserOption"></param>
        /// <param name="linkGuid"></param>
        private void ProcessClick(Elnerex.MindManager.Interop.Topic pTopic,
                                                            string target,                                                            
                                                           BrowserLinkType type,
                                                         bool checkBrowserOption,
                                                         string linkGuid=null)
        {
            // Setting the topic must come before the poll, because the poll reads _selectedTopic
            // to rebuild BrowserLinks from scratch. The search below only sees what that rebuild
            // produced.
            _selectedTopic = pTopic;
            PollingForSelectedObjects(null, checkBrowserOption);
            string linkName = GetLinkNameFromTarget(target, type);
            foreach (BrowserLink link in BrowserLinks.GetAllLinks())
            {
                // A null linkGuid matches any Guid, which is how hyperlinks are found. Attachments
                // must also match on Guid. Only the first match is navigated to; if none matches,
                // nothing is shown and _lastOpenedTarget keeps its old value.
                if (link.Name == linkName && link.Type == type && ((linkGuid?.Equals(link.LinkGuid) ?? true)))
                {
                    _lastOpenedTarget = target;

                    // Turned off before ShowViewer, so showing the pane does not first load a
                    // default page over the requested link.
                    ViewerForm.LoadHomePageOnInit = false; //avoid loading a default home page

                    ShowViewer(true);
                    this.ViewerForm.NavigateToAddress(link);

                    break;
                }
            }
        }

        /// <summary>
        /// Browser event. called only after url is loaded
        /// After success should navigate to the right browser link
        /// </summary>
        /// <param name="success"></param>
        private void ViewerForm_OnUrlLoading(bool success)
        {
            // Runs after the form reports a load. With no pending target it does nothing. On
            // success it shows the pane, gives the form the current link list and selects the link
            // whose name matches the pending target. On failure it opens the first matching link
            // externally. Either way the target is cleared only when a link matches.
            if (_lastOpenedTarget == null) return;

            if (success) // URL loaded
            {
                if (_lastOpenedTarget == null) return;
                ShowViewer(true);
                
                this.ViewerForm.BrowserLinks = this.BrowserLinks;
                this.ViewerForm.UpdateComboBox(false);
                
                // Find target BL
                foreach (BrowserLink link in BrowserLinks.GetAllLinks())
                {
                    // Each link's own Type is used to derive the name, because the pending target
                    // was stored without its type.
                    if (link.Name == GetLinkNameFromTarget(_lastOpenedTarget, link.Type))
                    {
                        this.ViewerForm.SetSelectedIndex(link.NumberInBrowser, false);
                        _lastOpenedTarget = null;

                        return;
                    }
                }
            }
            else // Opening in external viewer
            {
                foreach (BrowserLink link in BrowserLinks.GetAllLinks())
                {
                    if (link.Name == GetLinkNameFromTarget(_lastOpenedTarget, link.Type))
                    {
                        Utility.OpenExternally(link.Url);
                        _lastOpenedTarget = null;
                        break;
                    }
                }
            }
        }
        /// <summary>
        /// BrowserForm event 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ViewerForm_OnHideViewerPane(object sender, EventArgs e)
        {
            CloseViewerPane();
        }

        /// <summary>
        /// Returns string which is the linkname, the link name will be unique name
        /// comparability between different MindManager version
        /// </summary>
        /// <param name="target"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        private string GetLinkNameFromTarget(string target, BrowserLinkType type)
        {
            // The name is derived by BrowserLinksList from the type and the target. ProcessClick
            // and ViewerForm_OnUrlLoading both compare against names built this way, so both must
            // keep using this method.
            return BrowserLinksList.GetBrowserLinkNameFromURL(type, target);
        }

        /// <summary>
        /// The finalizer passes false, so only references are dropped. COM objects are never
        /// released from the finalizer thread.
        /// </summary>
        ~ViewerComponent()
        {
            Dispose(false);
        }

        /// <summary>
        /// Rebuilds the browser links from the hyperlinks and attachments of the selected topic
        /// </summary>
        /// <param name="pState"></param>
        /// <param name="checkBrowserOption"></param>
        private void PollingForSelectedObjects(object pState, bool checkBrowserOption)
        {
            // The list is emptied before anything else, so with no selected topic, or after a
            // failure, BrowserLinks stays empty instead of holding the previous topic's links.
            // Exceptions are logged and not rethrown, so ProcessClick always goes on to its
            // search.
            BrowserLinks.RemoveAllBrowserLinks();
            try
            {
                if (_selectedTopic != null)
                {
                    // Hyperlinks are added before attachments, so hyperlinks take the lower
                    // NumberInBrowser values.
                    IfHyperlinkAddToBrowserLinks(checkBrowserOption);
                    IfAttachmentsCopyToTempAndAddToBrowserLinks(checkBrowserOption);
                }
            }
            catch (NullReferenceException e)
            {
                Logger.Error("NRE in polling [PollingForSelectedObjects].", e);
            }
            catch (Exception e)
            {
                Logger.Error("Error in polling [PollingForSelectedObjects].", e);
            }
        }

        private void IfAttachmentsCopyToTempAndAddToBrowserLinks(bool checkBrowserOption)
        {
            // Skipped when the topic has no attachments, or when the ribbon option is checked and
            // auto-view of attachments is off. Each attachment is downloaded, and the local path
            // becomes the link URL while the attachment's file name becomes its display name.
            bool autoViewOff = checkBrowserOption && !_ribbonBarManager.AutoViewAttachments;
            if (_selectedTopic.Attachments.Count != 0 && !autoViewOff)
            {
                foreach (Attachment attachment in _selectedTopic.Attachments)
                {
                    try
                    {
                        string downloadedPath = attachment.Download();
                        // The next index comes from the current list length. Because a failed
                        // download adds nothing, indexes stay contiguous: if three attachments are
                        // polled and the second fails, the two links get consecutive numbers.
                        BrowserLink link = new BrowserLink(downloadedPath, attachment.FileName, BrowserLinkType.Attachment, _activeDocument.Guid, _selectedTopic.Guid, BrowserLinks.GetAllLinks().Length, -1, attachment.Guid);
                        BrowserLinks.AddBrowserLink(link);
                    }
                    catch (Exception)
                    {
                        Logger.Warning("Error in adding browser link [PollingForSelectedObjects]. NON-CRITICAL.");
                    }
                }
            }
        }

        private void IfHyperlinkAddToBrowserLinks(bool checkBrowserOption)
        {
            // Runs when the option is not checked or auto-view of hyperlinks is on. Each hyperlink
            // becomes a link whose URL and name are the same absolute address.
            if (!checkBrowserOption || _ribbonBarManager.AutoViewHyperlinks)
            {
                foreach (Hyperlink hyperlink in _selectedTopic.Hyperlinks)
                {
                    string address = null;
                    // Absolute links get "#bookmark" added here. Relative ones get it inside
                    // GetHyperlinkAbsoluteAddress, so either way the bookmark is appended once.
                    if (hyperlink.Absolute)
                    {
                        address = hyperlink.Address;
                        if (hyperlink.Bookmark.Length > 0)
                        {
                            address = address + "#" + hyperlink.Bookmark;
                        }
                    }
                    else
                    {
                        address = GetHyperlinkAbsoluteAddress(hyperlink);
                    }
                    BrowserLink link = new BrowserLink(address, address, BrowserLinkType.HyperLink, _activeDocument.Guid, _selectedTopic.Guid, BrowserLinks.GetAllLinks().Length, -1, null);
                    BrowserLinks.AddBrowserLink(link);
                }
            }
        }

        /// <summary>
        /// Builds the absolute form of a hyperlink and appends "#bookmark" when one is set. For
        /// relative links it uses the active document's hyperlink base. When
        /// AllForms.GetPathWithoutRelation returns just the bare file name, the base is prefixed to
        /// the address. For example, base "C:\maps\" with address "a.pdf" gives "C:\maps\a.pdf".
        /// Otherwise the helper's result is used as it stands.
        /// </summary>
        private string GetHyperlinkAbsoluteAddress(Elnerex.MindManager.Interop.Hyperlink link)
        {
            string address = string.Empty;
            if (link.Absolute)
            {
                address = link.Address;
            }
            else
            {
                string hyperlinkBase = _activeDocument.Properties.CurrentHyperlinkBase;
                if (Path.GetFileName(link.Address) == AllForms.GetPathWithoutRelation(link.Address, hyperlinkBase))
                {
                    address = hyperlinkBase + link.Address;
                }
                else
                {
                    address = AllForms.GetPathWithoutRelation(link.Address, hyperlinkBase);
                }
            }
            if (link.Bookmark.Length > 0)
            {
                address = address + "#" + link.Bookmark;
            }
            return address;
        }

        /// <summary>
        /// The hook handlers below return true when they acted on the key and false otherwise, and
        /// that value is handed back to Hooks. Each acts only when the form reports its combo box
        /// as selected, and checks a single virtual-key code.
        /// </summary>
        private bool EnterCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            if (keyBoardInfo.vkCode == 13)
            {
                if (ViewerForm.IsComboSelected())
                {
                    // Called directly through the delegate on the hook's thread. The null link
                    // leaves the form to navigate from its own combo text.
                    NavigateDelegate navigate = new NavigateDelegate(ViewerForm.NavigateByPressingEnter);
                    navigate(null);
                    return true;
                }
            }
            return false;
        }

        private bool PasteCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            if (keyBoardInfo.vkCode == 86)
            {
                if (ViewerForm.IsComboSelected())
                {
                    // The clipboard text replaces the whole combo text instead of being inserted
                    // at the caret.
                    ViewerForm.ComboText = System.Windows.Forms.Clipboard.GetText();
                    return true;
                }
            }
            return false;
        }

        private bool BrowserKeyCatched(string keys)
        {
            if (!string.IsNullOrEmpty(keys))
            {
                if (ViewerForm.IsBrowserSelected())
                {
                    ViewerForm.BrowserKeyPressed(keys);
                    return true;
                }
            }
            return false;
        }

        private bool CopyCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            if (keyBoardInfo.vkCode == 67)
            {
                if (ViewerForm.IsComboSelected())
                {
                    // Copies the whole combo text, whatever part of it is selected.
                    System.Windows.Forms.Clipboard.SetText(ViewerForm.ComboText);
                    return true;
                }
            }
            return false;
        }

        private bool CutCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            if (keyBoardInfo.vkCode == 88)
            {
                if (ViewerForm.IsComboSelected())
                {
                    // The whole combo text goes to the clipboard and the combo is then emptied.
                    System.Windows.Forms.Clipboard.SetText(ViewerForm.ComboText);
                    ViewerForm.ComboText = "";
                    return true;
                }
            }
            return false;
        }

        private bool UndoCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            // 90 is the virtual-key code for Z.
            if (keyBoardInfo.vkCode == 90)
            {
                // The key is consumed with no other action whenever the combo is selected.
                if (ViewerForm.IsComboSelected())
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Toggles the pane on its key code, whatever the focus is, then posts a message to the
        /// host window. The handler uses _browserPane without a null check, so it depends on
        /// AddBrowserPane having succeeded.
        /// </summary>
        private bool ViewerCatched(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo)
        {
            if (keyBoardInfo.vkCode == 86)
            {
                _browserPane.Visible = !_browserPane.Visible;
                PostMessage(_appHelper.Application.hWnd, 513, IntPtr.Zero, IntPtr.Zero);
                return true;
            }
            return false;
        }

        private void GrabUrlClick(object sender, EventArgs e)
        {
            // The current location is stored on the form before the topic is added, and is then
            // passed as the new topic's hyperlink, with the page title as the topic text.
            ViewerForm.CurrentPage = ViewerForm.GetLocationURL();
            AddNewTopicByUrl(ViewerForm.GetPageTitle(), ViewerForm.CurrentPage);
        }

        /// <summary>
        /// Changes the pane only when its visibility differs from the request, and keeps
        /// _browserPaneVisible in step. Activate runs only on show, so a hidden pane is never
        /// brought to the front.
        /// </summary>
        private void ShowViewer(bool show)
        {
            if (_browserPane.Visible != show)
            {
                _browserPane.Visible = show;
                _browserPaneVisible = show;
                if (show)
                    _browserPane.Activate();
            }
        }

        /// <summary>
        /// Creates the form and embeds it as a host task pane with a DPI-dependent icon and
        /// localized captions, restores the saved width, then starts the keyboard hook on this
        /// thread. It caches the active document and selected topic and leaves the pane hidden with
        /// its tab visible. Any exception reaching the outer catch is logged and the whole
        /// component is disposed.
        /// </summary>
        protected void AddBrowserPane()
        {
            try
            {
                CreateBrowserForm();
                ResourceManager resources = new ResourceManager("Mm8Browser.StringResources.ResStr", System.Reflection.Assembly.GetExecutingAssembly());
                Logger.Info("Manager created.");
                try
                {
                    try
                    {
                        string iconPath = "";
                        using (Graphics graphics = ViewerForm.CreateGraphics())
                        {
                            // The scale is the larger DPI axis divided by 96. For example, 144 DPI
                            // gives 1.5 and uses the standard icon, while 192 DPI gives 2.0 and
                            // uses the 32-pixel icon.
                            float scale = Math.Max(graphics.DpiX, graphics.DpiY) / 96f;
                            iconPath = scale < 2f ? AllForms.ICON_BROWSER_PATH : AllForms.ICON_BROWSER_PATH_32;
                        }
                        // The form's window handle is passed as a 32-bit integer. The captions
                        // come from the string resources opened above, which the finally block
                        // releases whether or not the pane was created.
                        _browserPane = _appHelper.Application.TaskPanes.Add(ViewerForm.Handle.ToInt32(), iconPath, resources.GetString("BrowserLongCaption"), resources.GetString("BrowserShortCaption"));
                        _browserPane.Width = RegistryHelper.BrowserWidth;
                        // Failures inside this inner try are swallowed, and _browserPane then
                        // stays null. The first use of it further down throws, which lands in the
                        // outer catch and disposes the component, including the hook already
                        // started.
                        ViewerForm.ParentTaskPane = _browserPane;
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    resources.ReleaseAllResources();
                }
                Logger.Info("Browser Pane created.");
                Logger.Info("Resources are released.");
                Logger.Info("Component set.");
                Logger.Info("Events added.");
                Logger.Info("Resize event is added.");
                Logger.Info("Closed and disposed.");

                _hook = new Hooks();
                _hook.EnterEvent += new Hooks.HookEventHandler(EnterCatched);
                _hook.ViewerEvent += new Hooks.HookEventHandler(ViewerCatched);
                _hook.PasteEvent += new Hooks.HookEventHandler(PasteCatched);
                _hook.CopyEvent += new Hooks.HookEventHandler(CopyCatched);
                _hook.CutEvent += new Hooks.HookEventHandler(CutCatched);
                _hook.UndoEvent += new Hooks.HookEventHandler(UndoCatched);
                _hook.BrowserKeyEvent += new Hooks.BrowserKeyPassThroughtEventHandler(BrowserKeyCatched);
                Logger.Info("Hooks initialized.");
                // The hook is started only after all handlers are attached, so no event is raised
                // with missing subscribers.
                _hook.Start(GetCurrentThreadId());
                Logger.Info("Hooks started.");

                _activeDocument = _appHelper.ActiveDocument;
                Logger.Info("Active document.");
                _selectedTopic = _appHelper.GetSelectedTopic();
                Logger.Info("Selected topic.");

                _browserPane.Visible = _browserPaneVisible;
                _browserPane.TabVisible = true;
                if (_browserPaneVisible)
                {
                    _browserPane.Activate();
                }
                // Visibility was just set from _browserPaneVisible, so this call changes nothing
                // when the pane is already hidden. It hides the pane if it is showing.
                ShowViewer(false);
                Logger.Info("Browser Pane added.");
            }
            catch (Exception e)
            {
                Logger.Error("Error in adding browser pane [AddBrowserPane].", e);
                Dispose(true);
            }
        }

        public void ExtractIcons()
        {
            // All AllForms paths are derived from the host's local directory. TEMPFOLDER is
            // Temp\Viewer under it, and Polling, NewSaves and both icon files sit inside
            // TEMPFOLDER, so the recursive delete in Dispose removes them all.
            AllForms.IMAGESFOLDER = Path.Combine(@_appHelper.Application.GetPath(Elnerex.MindManager.Interop.MmDirectory.mmDirectoryLocal), "Sys");
            AllForms.TEMPFOLDER = Path.Combine(@_appHelper.Application.GetPath(Elnerex.MindManager.Interop.MmDirectory.mmDirectoryLocal), "Temp", "Viewer");
            AllForms.TEMPFOLDERPOLLING = Path.Combine(AllForms.TEMPFOLDER, "Polling");
            AllForms.TEMPFOLDERNEWSAVES = Path.Combine(AllForms.TEMPFOLDER, "NewSaves");
            AllForms.ICON_BROWSER_PATH = Path.Combine(AllForms.TEMPFOLDER, "TP_Browser.png");
            AllForms.ICON_BROWSER_PATH_32 = Path.Combine(AllForms.TEMPFOLDER, "TP_Browser_32.png");
            
            // The keys are manifest resource names in this assembly, and the values are the files
            // each resource is written to.
            Dictionary<string, string> icons = new Dictionary<string, string>();
            icons.Add("Mm8Browser.Resources.png.TP_Browser.png", AllForms.ICON_BROWSER_PATH);
            icons.Add("Mm8Browser.Resources.png.TP_Browser_32.png", AllForms.ICON_BROWSER_PATH_32);
            
            try
            {
                // The subfolders are created only together with a missing TEMPFOLDER. If
                // TEMPFOLDER already exists without them, they are not created here.
                if (!System.IO.Directory.Exists(AllForms.TEMPFOLDER))
                {
                    System.IO.Directory.CreateDirectory(AllForms.TEMPFOLDER);
                    System.IO.Directory.CreateDirectory(AllForms.TEMPFOLDERPOLLING);
                    System.IO.Directory.CreateDirectory(AllForms.TEMPFOLDERNEWSAVES);
                }
                foreach (KeyValuePair<string, string> pair in icons)
                {
                    // An existing icon file is deleted and written again, so each start rewrites
                    // both icons. Any failure, including a missing resource stream, ends in
                    // InitializeException, which Initialize catches and answers by disposing the
                    // component.
                    System.IO.Stream iconStream = this.GetType().Assembly.GetManifestResourceStream(pair.Key);
                    System.Drawing.Image iconImg = System.Drawing.Image.FromStream(iconStream);
                    if (!System.IO.File.Exists(pair.Value))
                    {
                        iconImg.Save(pair.Value);
                    }
                    else
                    {
                        try
                        {
                            System.IO.File.Delete(pair.Value);
                            iconImg.Save(pair.Value);
                        }
                        catch (IOException e)
                        {
                            Logger.Error("Error in saving icons [ExtractIcons].", e);
                            throw new InitializeException();
                        }
                    }
                    iconImg.Dispose();
                    iconStream.Close();
                }
                Logger.Info("Icons extracted.");
            }
            catch (Exception ex)
            {
                Logger.Error("Error creating directories [ExtractIcons].", ex);
                throw new InitializeException(); 
            }
        }
        /// <summary>
        /// For use by ViewerControl
        /// </summary>
        /// <returns>Elnerex Application pointer</returns>
        public Object GetApplication()
		{
			// Returns the host application object held by the helper. This throws after Dispose
			// has cleared _appHelper.
			return _appHelper.Application;
		}


        /// <summary>
        /// DocumentClosedEvent event. called when document is closed
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource">The closed Document</param>
        /// <param name="pExtra"></param>
        private void DocumentClosedEvent_Fire(int eventFlag,
            Elnerex.MindManager.Interop.MmEventTime time,
            object pSource,
            ref object pExtra)
        {
            try
            {
                // The closed-document actions run synchronously on the event thread. Errors are
                // logged, and the source document is released in every case.
                DocumentClosedActions(null);
            }

            catch (Exception e)
            {
                Logger.Error("Error in polling [DocumentClosedEvent_Fire].", e);
            }
            Utility.Release(pSource);
        }

        /// <summary>
        /// DocumentAdded Event. called when document is added
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void DocumentAddedEvent_Fire(int eventFlag,
                                             Elnerex.MindManager.Interop.MmEventTime time,
                                             object pSource,
                                             ref object pExtra)
        {
            // The added document is not used, so its COM reference is released straight away.
            Utility.Release(pSource);
        }

        /// <summary>
        /// DocumentOpenedEvent event. called when document is opened
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void DocumentOpenedEvent_Fire(int eventFlag,
                                              Elnerex.MindManager.Interop.MmEventTime time,
                                              object pSource,
                                              ref object pExtra)
        {
            try
            {
                // The opened-document action runs through the thread manager on a named STA
                // thread, with the document passed as its argument. pSource is released right
                // after the call returns.
                _threadsManager.JoinThread(
                    ThreadsManager.ViewerThreads.ThreadOpenedDocument,
                    ApartmentState.STA,
                    new ParameterizedThreadStart(DocumentOpenedActions),
                    pSource);
            }
            catch (Exception e)
            {
                Logger.Error("Error in polling [DocumentOpenedEvent_Fire].", e);
            }
            Utility.Release(pSource);
        }

        /// <summary>
        /// DocumentSaveEvent event. fires when document is saved
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void DocumentSavedEvent_Fire(int eventFlag,
                                             Elnerex.MindManager.Interop.MmEventTime time,
                                             object pSource,
                                             ref object pExtra)
        {
            try
            {
                // Only the document's Guid is handed to the worker thread, so that thread does not
                // hold the COM document that is released right afterwards.
                _threadsManager.JoinThread(
                    ThreadsManager.ViewerThreads.ThreadSavedDocument,
                    ApartmentState.STA,
                    new ParameterizedThreadStart(DocumentSavedActions),
                    (pSource as Document).Guid);
            }
            catch (Exception e)
            {
                Logger.Error("Error in polling [DocumentSavedEvent_Fire].", e);
            }
            Utility.Release(pSource);
        }

        /// <summary>
        /// DocumentActivatedEvent event. called when document gets focus
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void DocumentActivatedEvent_Fire(int eventFlag,
                                                 Elnerex.MindManager.Interop.MmEventTime time,
                                                 object pSource,
                                                 ref object pExtra)
        {
            try
            {
                // The old document and topic are released before being replaced. pSource is kept
                // as the new active document and is not released here, unlike in the other
                // document handlers.
                if (this._activeDocument != null)
                {
                    Utility.Release(this._activeDocument);
                }
                if (_selectedTopic != null)
                {
                    Utility.Release(this._selectedTopic);
                }
                this._activeDocument = (Elnerex.MindManager.Interop.Document)pSource;
                this._selectedTopic = _appHelper.GetSelectedTopic();
                // Rebuilds the combo box from the visited links for the newly active document.
                DocumentActivatedBrowserPaneActions(pSource);
            }
            catch (Exception e)
            {
                Logger.Error("Error in polling [DocumentActivatedEvent_Fire].", e);
            }
        }

        /// <summary>
        /// DocumentDeactivatedEvent event. called when document loses focus
        /// </summary>
        /// <param name="eventFlag"></param>
        /// <param name="time"></param>
        /// <param name="pSource"></param>
        /// <param name="pExtra"></param>
        private void DocumentDeactivatedEvent_Fire(int eventFlag,
                                                   Elnerex.MindManager.Interop.MmEventTime time,
                                                   object pSource,
                                                   ref object pExtra)
        {
            try
            {
                DocumentDeactivatedBrowserPaneActions(pSource);
            }
            catch (Exception e)
            {
                Logger.Error("Error in polling [DocumentDeactivatedEvent_Fire].", e);
            }
            Utility.Release(pSource);
        }


        private void DocumentDeactivatedBrowserPaneActions(object pSource)
        {


        }

        private void DocumentClosedActions(object pSource)
        {
            // The pane width is saved to the registry, where AddBrowserPane reads it at the next
            // start. The combo box is then reset to the visited links.
            RegistryHelper.BrowserWidth = _browserPane.Width;
            ViewerForm.RemoveAllComboItems();
            ViewerForm.FillVisitedLinks();
        }
        private void DocumentSavedActions(object pSource)
        {

        }
        private void DocumentOpenedActions(object pSource)
        {

        }

        private void DocumentActivatedBrowserPaneActions(object pSource)
        {

            // The combo box is emptied before it is refilled, so entries from the previous
            // document do not remain.
            ViewerForm.RemoveAllComboItems();
            ViewerForm.FillVisitedLinks();

        }

        private void CommandHyperLinks_UpdateState(ref bool Enabled, ref bool Checked)
        {
                                   // The enabled state is always true. The check mark mirrors the
                                   // auto-view flag kept by the ribbon manager.
                                   Enabled = true;
            Checked = _ribbonBarManager.AutoViewHyperlinks;
        }
        private void CommandAttachments_UpdateState(ref bool Enabled, ref bool Checked)
        {
            Enabled = true;
            // The check mark follows the attachments auto-view flag, in the same way as for
            // hyperlinks above.
            Checked = _ribbonBarManager.AutoViewAttachments;
        }
        void CommandOpenHyperlinkExternally_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            pEnabled = true;
            pChecked = false;
        }
        void CommandOpenHyperlinkInBrowser_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
              pEnabled = true;
              pChecked = false; 
        }

        void CommandOpenAttachmentExternally_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            pEnabled = true;
            pChecked = false;
        }

        /// <summary>
        /// Flips hyperlink auto-view and updates the feedback label. When the option turns off
        /// while the pane is active and not showing an office attachment, the page is stopped,
        /// blanked and hidden. The open-externally menu command is then shown only while auto-view
        /// is on.
        /// </summary>
        private void CommandViewHyperlinks_Click()
        {
            _ribbonBarManager.AutoViewHyperlinks = !_ribbonBarManager.AutoViewHyperlinks;
            _ribbonBarManager.CommandAutoViewHyperLinks.FeedbackLabel = _ribbonBarManager.AutoViewHyperlinks ? "On" : "Off";

            if (!_ribbonBarManager.AutoViewHyperlinks)
            {
                if (_browserPane.IsActivated && !ViewerForm.IsShowingOfficeAttachment())
                {
                    ViewerForm.StopBrowsing();
                    ViewerForm.NavToBlank();
                    ShowViewer(false);
                }
            }
            _ribbonBarManager.CommandOpenHyperlinkExternally.VisibleInDynamicMenu = _ribbonBarManager.AutoViewHyperlinks;
        }
        /// <summary>
        /// Flips attachment auto-view. When it turns off, an office attachment currently shown in
        /// an active pane is blanked and hidden.
        /// </summary>
        private void CommandViewAttachments_Click()
        {
            _ribbonBarManager.AutoViewAttachments = !_ribbonBarManager.AutoViewAttachments;
            _ribbonBarManager.CommandAutoViewAttachments.FeedbackLabel = _ribbonBarManager.AutoViewAttachments ? "On" : "Off";

            if (!_ribbonBarManager.AutoViewAttachments)
            {
                if (_browserPane.IsActivated && ViewerForm.IsShowingOfficeAttachment())
                {
                    ViewerForm.NavToBlank();
                    ShowViewer(false);
                } 
            }

            // The AND can only hide commands. Turning the option back on leaves them hidden until
            // TopicSelectedEvent_Fire recomputes them on the next selection.
            foreach (Elnerex.MindManager.Interop.Command cmd in _ribbonBarManager.CommandsOpenAttachmentExternally)
                cmd.VisibleInDynamicMenu = cmd.VisibleInDynamicMenu && _ribbonBarManager.AutoViewAttachments;
        }
        /// <summary>
        /// Opens the hovered hyperlink of the last selected topic through the host. The flag is set
        /// first, so LinkManager_BeforeHyperlinkOpened does not route the link into the viewer,
        /// apart from a local PDF with a page fragment. The hovered index falls back to the host's
        /// last submenu value, never below 1.
        /// </summary>
        private void CommandOpenHyperlinkExternally_Click()
        {
            _openingType.OpenExernally = true;
            //action fire from ribbon

            Document activeDoc = _appHelper.ActiveDocument;
            Topic selectedTopic = _appHelper.ActiveDocument.Selection.Count > 0 ? (_appHelper.ActiveDocument.Selection[_appHelper.ActiveDocument.Selection.Count] as Topic) : null;


            /*This hyper link requir that the CommandOpenHyperlinkExternally is hooked up to a visual 
            control which has an id 0. */
            int indexForHyperLink = activeDoc.HoveredLinkTitleIndex;
            if (indexForHyperLink == 0)
                indexForHyperLink = Math.Max(1, _appHelper.Application.LastSubMenu);

            if (selectedTopic!=null)
            {                
                Hyperlink hyperlink = selectedTopic.Hyperlinks[indexForHyperLink];
                hyperlink.Open(true);    
            }
        }
        /// <summary>
        /// Opens the hovered hyperlink in the viewer, with the auto-view option ignored, by calling
        /// ShouldOpenUrl with false and ProcessClick with false. A usage event is sent before
        /// opening, and also when the link is not eligible. The feedback managers are released in
        /// the finally block, whatever the outcome.
        /// </summary>
        private void CommandOpenHyperlinkInBrowser_Click()
         {
             Document activeDoc = _appHelper.ActiveDocument;
             Topic selectedTopic = activeDoc.Selection.Count > 0 ? (activeDoc.Selection[activeDoc.Selection.Count] as Topic) : null;
                     
             IFeedbackManager feedbackMgr = null;
                IDocumentFeedbackManager feedbackMgrDoc = null;
                try
                {
                    feedbackMgr = _appHelper.Application.FeedbackManager;
                    feedbackMgrDoc = feedbackMgr.GetDocumentManager(activeDoc);

                    //This hyper link requires that the CommandOpenHyperlinkExternally is hooked up to a visual control which has an id 0. 
                    int tempLinkIndex = activeDoc.HoveredLinkTitleIndex;
                    if (tempLinkIndex == 0)
                        tempLinkIndex = Math.Max(1, _appHelper.Application.LastSubMenu);
                    // The hovered-link index comes first. When it is 0, the host's last submenu
                    // value is used, with a minimum of 1. selectedTopic is null when nothing is
                    // selected, and this line then throws.
                    Hyperlink hyperlink = selectedTopic.Hyperlinks[tempLinkIndex];

                    if (this.ShouldOpenUrl(hyperlink.Address, false))
                    {
                        if (!_openingType.OpenExernally)
                        {
                            //Send an event to Advanced Usage feedback system.
                            string feedback = feedbackMgr[MmFeedbackActions.MmFeedbackActionHyperlinkOpened];
                            feedbackMgrDoc.SendCustomEvent(MmFeedbackCategories.MmFeedbackCategoryMapObjects, feedback, hyperlink.Address, 0);

                            _openingType.OpenExernally = false;
                            this.ProcessClick(selectedTopic, GetHyperlinkAbsoluteAddress(hyperlink),
                                BrowserLinkType.HyperLink, false);
                        }
                        else
                        {
                            // This branch runs only when the flag was already set before the
                            // click. The host then opens the link itself, and the callback that
                            // follows skips the viewer.
                            _openingType.OpenExernally = true;
                            hyperlink.Open(true);
                        }
                    }
                    else
                    {
                        //Send an event to Advanced Usage feedback system.
                        //Need to send this event so that Advanced Usage System understands when there's
                        //an external open event for a hyperlink (so that it can decide if it should count the task as viewed or not)
                        string feedback = feedbackMgr[MmFeedbackActions.MmFeedbackActionHyperlinkOpened];
                        feedbackMgrDoc.SendCustomEvent(MmFeedbackCategories.MmFeedbackCategoryMapObjects, feedback, hyperlink.Address, 0);

                    }
                }
                finally
                {
                    Utility.Release(feedbackMgrDoc);
                    Utility.Release(feedbackMgr);
                }
            }


        /// <summary>
        /// Reads the current selection again before adding. Nothing is added unless the active
        /// document exists and is editable. With a selected topic the new topic becomes its
        /// subtopic; otherwise it goes under the central topic.
        /// </summary>
        public void AddNewTopicByUrl(string topicName, string url)
        {
            if (_selectedTopic != null)
            {
                Utility.Release(_selectedTopic);
            }
            _selectedTopic = _appHelper.GetSelectedTopic();
            if (_appHelper.ActiveDocument?.IsEditable ?? false)
            {
                if (_selectedTopic != null)
                {
                    AddSubTopicToSelectedTopicFromURL(topicName, url);
                }
                else
                {
                    AddMainTopicByUrl(topicName, url);
                }
            }
        }

        private void AddMainTopicByUrl(string topicName, string url)
        {
            try
            {
                // Uses the cached _activeDocument, which DocumentActivatedEvent_Fire keeps
                // current. Failures, including a missing document, are logged and not rethrown.
                Topic newTopic = _activeDocument.CentralTopic.AddSubTopic(topicName);
                Hyperlink hypLink = newTopic.Hyperlinks.AddHyperlink(url);
            }
            catch (Exception e)
            {
                Logger.Error("Error adding subtopic. Selected Topic doesn't exist. [AddNewTopicByUrl].", e);    
            }
        }

        private void AddSubTopicToSelectedTopicFromURL(string topicName, string url)
        {
            try
            {
                // Creates the subtopic and attaches the URL as its hyperlink. Any error is logged
                // instead of being passed to the caller.
                Topic newTopic = _selectedTopic.AddSubTopic(topicName);
                Hyperlink hypLink = newTopic.CreateHyperlink(url);
            }
            catch (Exception e)
            {
                Logger.Error("Error adding subtopic. Selected Topic exists. [AddNewTopicByUrl].", e);
            }
        }

        public void EditDocument(string strPath)
        {
            // The combo is cleared first, so the pane shows only this single attachment link,
            // named by its file name and with empty document and topic Guids.
            this.ViewerForm.RemoveAllComboItems();
            ShowViewer(true);
            this.ViewerForm.NavigateToAddress(new BrowserLink(strPath, Path.GetFileName(strPath), BrowserLinkType.Attachment, string.Empty , string.Empty ));
        }

        /// <summary>
        /// ViewDocument is called if URL is clicked.
        /// </summary>
        /// <param name="strURI"></param>
        public void ViewDocument(string strURI)
        {
            // Shows a single hyperlink whose URL and display name are both the given URI, with
            // empty Guids, so it is not tied to any topic.
            ViewerForm.RemoveAllComboItems();

            ShowViewer(true);

            this.ViewerForm.NavigateToAddress(new BrowserLink(strURI, strURI, BrowserLinkType.HyperLink, string.Empty , string.Empty ));
        }

        /// <summary>
        /// Close viewer event
        /// </summary>
        public void CloseDocument()
        {
            // Viewing is stopped before the pane is hidden.
            this.ViewerForm.StopViewing();
            ShowViewer(false);
        }

        /// <summary>
        /// Open the viewer pane
        /// </summary>
        public void OpenViewerPane()
        { 
            ShowViewer(true); 
        }
        /// <summary>
        /// Close the viewer pane
        /// </summary>
        public void CloseViewerPane()
        {  
            ShowViewer(false); 
        }
        /// <summary>
        /// Whether the viewer pane is visible
        /// </summary>
        public bool IsViewerPaneOpen
        {
            // Reads the pane directly, so this throws if the pane was never created or has been
            // disposed.
            get { return _browserPane.Visible; }
        }

        /// <summary>
        /// Get current browser's URL
        /// </summary>
        public string BrowserURL
        {
            get { return this.ViewerForm.GetLocationURL(); }
        }

        /// <summary>
        /// AutoViewAttachments property
        /// </summary>
        public bool AutoViewAttachments
        {
            // Delegates to the ribbon manager, which holds the flag also used by the link
            // callbacks and the toggle command.
            get { return _ribbonBarManager.AutoViewAttachments; }

            set { _ribbonBarManager.AutoViewAttachments = value; }
        }

        /// <summary>
        /// AutoViewHyperlinks property
        /// </summary>
        public bool AutoViewHyperlinks
        {
            // Delegates to the ribbon manager in the same way. Setting it here does not update the
            // feedback label or the menu visibility, which CommandViewHyperlinks_Click does.
            get { return _ribbonBarManager.AutoViewHyperlinks; }

            set { _ribbonBarManager.AutoViewHyperlinks = value; }
        }



        /// <summary>
        /// Open a hyperlink
        /// </summary>
        /// <param name="topic"></param>
        public void SelectHyperlink(Topic topic)
        {
            // Opens the topic's hyperlink through the host, so the link-manager callback decides
            // where it goes.
            if (topic.Hyperlink != null)
            {
                topic.Hyperlink.Open(true);
            }
        }

        /// <summary>
        /// Open an attachment
        /// </summary>
        /// <param name="topic"></param>
        /// <param name="attachmentIndex"></param>
        public void SelectAttachment(Topic topic, int attachmentIndex)
        {
            // The index is passed straight to the topic's Attachments collection, so the caller
            // must use that collection's own numbering. The open goes through the host and so
            // reaches LinkManager_BeforeAttachmentOpened.
            if(topic.Attachments!=null)
                (topic.Attachments[attachmentIndex] as IAttachment).OpenAttachment(true);
        }


	}
}
