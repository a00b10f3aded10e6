/*
 * Hosts a WebView2 browser in a user control and relays its navigation, new-window, close and
 * source events to the control's own events. The constructor starts initialization without
 * awaiting it; until CoreWebView2 exists, Navigate stores the address in a pending field and the
 * Uri property reports it. Initialization picks a user data folder and privacy options from
 * registry values, creates the environment, subscribes events, applies the stored setting fields,
 * navigates to any pending address and then raises OnCreated. Setting properties store their value
 * and apply it at once only when the core already exists.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using Microsoft.Web.WebView2.Core;
using Microsoft.Win32;
using Elnerex.IO.Utilities;

namespace Elnerex.UI.WPF.Controls
{
	/// <summary>
	/// Interaction logic for WebBrowserControl.xaml
	/// </summary>
	public partial class WebBrowserControl : UserControl, IWebViewService, IDisposable
	{
		public delegate void UriAction(Uri uri);
		public event EventHandler OnCreated;
		public event Navigating OnNavigating;
		public event Navigated OnNavigated;
		public event Navigating OnNewWindowRequested;
        public event UriAction OnSourceUriChanged;
        public event EventHandler OnCloseRequested;

        /// <summary>
        /// Holds the address requested before the core is ready; it is cleared after the navigation
        /// in initialization, after which Uri falls back to WebView.Source.
        /// </summary>
        private string m_initualizeUri;

		public Uri Uri
		{
			get
			{
                // Each read builds a new Uri from the pending string, so a relative or malformed
                // pending address throws UriFormatException here.
                if (!string.IsNullOrEmpty(m_initualizeUri))
				{
					return new Uri(m_initualizeUri);
				}
				return this.WebView.Source;
			}
		}

        private bool m_scriptErrorsSuppressed = false;
		public bool ScriptErrorsSuppressed
		{
			set
			{
				m_scriptErrorsSuppressed = value;
				UpdateScriptErrorsSetting();
			}
			get { return m_scriptErrorsSuppressed; }
		}

		#region IWebViewService Members

		private bool m_isContextMenuEnabled = true;
        public bool IsContextMenuEnabled
		{
			get { return m_isContextMenuEnabled; }
			set
			{
				m_isContextMenuEnabled = value;
                UpdateContextMenuSetting();
            }
		}        

        private bool m_errorPageEnabled = true;
        public bool ErrorPageEnabled
        {
            get { return m_errorPageEnabled; }
            set
            {
                m_errorPageEnabled = value;
                UpdateErrorPageEnabledSetting();
            }
        }

        #endregion

        public WebBrowserControl()
        {
            this.InitializeComponent();
            // The returned task is not awaited, so construction finishes before the core exists;
            // OnCreated is raised once it is ready.
            InitializeWebViewAsync();
        }

        #region IWebViewService Members

        public void Navigate(Uri uri)
		{
			this.Navigate(uri.AbsoluteUri);
		}

        public void Navigate(string uri)
        {
            if (this.WebView.CoreWebView2 == null)
            {
                m_initualizeUri = uri;
            }
            else
            {
                this.WebView.CoreWebView2.Navigate(uri);
            }
            
        }

        public void Stop()
		{
			this.WebView.Stop();
		}
        public bool RemoveCookies(string name)
        {
            Uri uri = new Uri(Uri.GetComponents(
                    UriComponents.Scheme | UriComponents.UserInfo | UriComponents.Host | UriComponents.StrongPort,
                    UriFormat.Unescaped));
            return RemoveCookies(name, uri);
        }
        public bool RemoveCookies(string name, Uri uri)
        {
            var results = false;
            try
            {
                if (this.WebView.CoreWebView2 == null)
                {
                    // Returns false without deleting anything while the core is not ready; any
                    // exception from the cookie manager also yields false.
                    return results;
                }
                this.WebView.CoreWebView2.CookieManager.DeleteCookies(name, uri.AbsoluteUri ?? string.Empty);
                results = true;
            }
            catch (Exception)
            {
                
            }
            
            return results;
        }
        public async Task<string> GetCookiesAsync()
        {
            Uri uri = new Uri(
                Uri.GetComponents(UriComponents.Scheme | UriComponents.UserInfo | UriComponents.Host | UriComponents.StrongPort, UriFormat.Unescaped));
            return await GetCookiesAsync(uri);
        }

        public async Task<string> GetCookiesAsync(Uri uri)
        {
            try
            {
                // Each cookie is converted to a System.Net cookie and back through the cookie
                // manager, and then only its name and value are kept.
                var cookies = (await this.WebView.CoreWebView2.CookieManager.GetCookiesAsync(uri.AbsoluteUri))
                    .Select(cookie => this.WebView.CoreWebView2.CookieManager.CreateCookieWithSystemNetCookie(cookie.ToSystemNetCookie()))
                    .Select(cookie => $"{cookie.Name}={cookie.Value}")
                    .ToList();
                // Pairs are joined with commas, so cookies a=1 and b=2 give a=1,b=2; a missing
                // core or any other exception gives an empty string.
                return string.Join(",", cookies);
            }
            catch (Exception)
            {
            }
			return string.Empty;
		}
		#endregion

		#region IDisposable Members

		void IDisposable.Dispose()
        {
            this.WebView?.Dispose();
        }

        #endregion

        #region Private Helpers

        private void OnServerCertificateErrorDetected(object sender, CoreWebView2ServerCertificateErrorDetectedEventArgs e)
        {
            // This handler is attached only when the EnableInsecureCertificates registry value is
            // above zero, and it then allows every request that has a server certificate error.
            e.Action = CoreWebView2ServerCertificateErrorAction.AlwaysAllow;
        }

        private void OnWindowRequested(object sender, CoreWebView2NewWindowRequestedEventArgs e)
		{
			// Subscribers decide Handled through the out argument; with several subscribers the
			// last one's value is kept, and with none cancel keeps e.Handled.
			var cancel = e.Handled;
			this.OnNewWindowRequested?.Invoke(new Uri(e.Uri, UriKind.Absolute), out cancel);
			e.Handled = cancel;
		}

        private void OnWindowCloseRequested(object sender, object e)
        {
            this.OnCloseRequested?.Invoke(this, EventArgs.Empty);
        }

        private void OnNavigationStarting(object sender, CoreWebView2NavigationStartingEventArgs e)
		{
			var cancel = e.Cancel;
			// As with new windows, no subscriber leaves e.Cancel unchanged; otherwise the last
			// subscriber's out value decides whether navigation is canceled.
			this.OnNavigating?.Invoke(new Uri(e.Uri, UriKind.Absolute), out cancel);
			e.Cancel = cancel;
		}

		private void OnNavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
		{
			// Passes the control's Uri property, not an address from the event arguments, together
			// with the success flag and HTTP status code.
			this.OnNavigated?.Invoke(Uri, e.IsSuccess, e.HttpStatusCode);
		}

        private void OnSourceChanged(object sender, CoreWebView2SourceChangedEventArgs e)
        {
            this.OnSourceUriChanged?.Invoke(Uri);
        }

		private async Task InitializeWebViewAsync()
		{
			// The data folder defaults to _mmwebview2 under the temp path; a non-empty
			// LocalUserDataDirectory registry value replaces it with a WebView2Sharp folder inside
			// that location.
			var dataDirectory = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "_mmwebview2");
			var setting = ReadUserDataLocation();
			if (!string.IsNullOrEmpty(setting))
			{
				dataDirectory = System.IO.Path.Combine(setting, "WebView2Sharp");
			}

            CoreWebView2EnvironmentOptions settings = null;
            if (ReadIncognitoSetting())
            {
                // Private mode passes the switch string as additional browser arguments and turns
                // off single sign-on with the OS primary account; the normal path passes no
                // arguments and turns it on.
                settings = new CoreWebView2EnvironmentOptions(
                    "--edge-webview-switches=--incognito", null, null, false, null);
                settings.AllowSingleSignOnUsingOSPrimaryAccount = false;
            }
            else
            {
                settings = new CoreWebView2EnvironmentOptions(
                    string.Empty, null, null);
                settings.AllowSingleSignOnUsingOSPrimaryAccount = true;
            }

            var webViewEnvironment = await CoreWebView2Environment.CreateAsync(null, dataDirectory, settings);
            await this.WebView.EnsureCoreWebView2Async(webViewEnvironment);
			// Events and settings are applied only after EnsureCoreWebView2Async, because each
			// helper returns early while CoreWebView2 is null; this carries values set before
			// initialization into the browser.
			SubscribeEvents();
			UpdateScriptErrorsSetting();
			UpdateContextMenuSetting();
            UpdateErrorPageEnabledSetting();
            if (!string.IsNullOrEmpty(m_initualizeUri))
            {
                WebView.CoreWebView2.Navigate(m_initualizeUri);
                m_initualizeUri = string.Empty;
            }
            OnCreated?.Invoke(this, EventArgs.Empty);
		}

		private void SubscribeEvents()
		{
			if (this.WebView.CoreWebView2 == null)
			{
				return;
			}
			this.WebView.CoreWebView2.NavigationStarting += OnNavigationStarting;
			this.WebView.CoreWebView2.NavigationCompleted += OnNavigationCompleted;
			this.WebView.CoreWebView2.NewWindowRequested += OnWindowRequested;
			this.WebView.CoreWebView2.WindowCloseRequested += OnWindowCloseRequested;
            this.WebView.CoreWebView2.SourceChanged += OnSourceChanged;
            if (AllowInsecureCertificates()) 
			{
                this.WebView.CoreWebView2.ServerCertificateErrorDetected += OnServerCertificateErrorDetected;
            }
		}

		private void UpdateScriptErrorsSetting()
		{
			if (this.WebView.CoreWebView2 == null)
			{
				return;
			}
			// Suppressing script errors is expressed by turning off WebView2's default script
			// dialogs.
			this.WebView.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = !m_scriptErrorsSuppressed;
		}

		private void UpdateContextMenuSetting()
		{
			if (this.WebView.CoreWebView2 == null)
			{
				return;
			}
			// One flag controls both the default context menu and the developer tools.
			this.WebView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = m_isContextMenuEnabled;
			this.WebView.CoreWebView2.Settings.AreDevToolsEnabled = m_isContextMenuEnabled;
		}

        private void UpdateErrorPageEnabledSetting()
        {
            if (this.WebView.CoreWebView2 == null)
            {
                return;
            }
            this.WebView.CoreWebView2.Settings.IsBuiltInErrorPageEnabled = m_errorPageEnabled;
        }

		private string ReadUserDataLocation()
		{
			return Registry.GetValue(MmRegistryUtilities.MmRegistrySettingsLocation, "LocalUserDataDirectory", null) as string;
		}
		
        private bool ReadIncognitoSetting()
        {
            // A missing value yields the default false and a missing key yields null;
            // Convert.ToInt32 turns both into 0, so only a value above zero enables the option.
            return (Convert.ToInt32(Registry.GetValue(
                    MmRegistryUtilities.MmRegistrySettingsLocation, "WebView2Private", false)) > 0);
        }

        private bool AllowInsecureCertificates()
        {
            return (Convert.ToInt32(Registry.GetValue(
                    MmRegistryUtilities.MmRegistrySettingsLocation, "EnableInsecureCertificates", false)) > 0);
        }        

        #endregion
    }
}
