using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using TaskPane = Elnerex.MindManager.Interop.TaskPane;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.WinForms;
using MindManagerViewer.Log;

namespace MindManagerViewer
{
    public delegate void UrlLoadingEventHandler(bool success);

    /// <summary>
    /// The viewer pane: an address box with the topic's and the visited links, a "grab URL"
    /// button, a close button and a WebView2 browser. The host docks it in a task pane.
    /// </summary>
    public class ViewerForm : Form
    {
        private const string BlankPage = "about:blank";

        /// <summary>Raised when a page finished loading; the argument tells whether it loaded.</summary>
        public event UrlLoadingEventHandler OnUrlLoading;
        /// <summary>Raised by the pane's close button.</summary>
        public event EventHandler OnHideViewerPane;

        private readonly Panel _toolbar;
        private readonly ComboBox _addressCombo;
        private readonly Button _goButton;
        private readonly Button _grabButton;
        private readonly Button _closeButton;
        private readonly WebView2 _browser;
        private Task<bool> _browserReady;
        private bool _selectingInCombo;
        private BrowserLink _currentLink;
        private string _locationUrl = BlankPage;
        private readonly List<BrowserLink> _visitedLinks = new List<BrowserLink>();

        public ViewerForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;

            _toolbar = new Panel { Dock = DockStyle.Top, Height = 28 };
            _addressCombo = new ComboBox { Location = new Point(2, 3), DisplayMember = "Name" };
            _addressCombo.SelectedIndexChanged += AddressCombo_SelectedIndexChanged;
            _goButton = new Button { Text = "Go", Width = 32, Height = 23, Top = 2 };
            _goButton.Click += (s, e) => NavigateByPressingEnter(null);
            _grabButton = new Button { Name = "GrabUrlButton", Text = "+", Width = 28, Height = 23, Top = 2 };
            _closeButton = new Button { Text = "X", Width = 28, Height = 23, Top = 2 };
            _closeButton.Click += (s, e) => OnHideViewerPane?.Invoke(this, EventArgs.Empty);
            _toolbar.Controls.AddRange(new Control[] { _addressCombo, _goButton, _grabButton, _closeButton });

            _browser = new WebView2 { Dock = DockStyle.Fill };
            Controls.Add(_browser);
            Controls.Add(_toolbar);
            BrowserForm_Resize(this, EventArgs.Empty);
        }

        /// <summary>The folder WebView2 keeps its data in.</summary>
        public string DataDirectory { get; set; }

        /// <summary>Whether the browser shows the home (blank) page when it starts.</summary>
        public bool LoadHomePageOnInit { get; set; } = true;

        /// <summary>The selected topic's links that UpdateComboBox lists.</summary>
        public BrowserLinksList BrowserLinks { get; set; }

        public TaskPane ParentTaskPane { get; set; }

        public string CurrentPage { get; set; }

        public string ComboText
        {
            get { return _addressCombo.Text; }
            set { _addressCombo.Text = value; }
        }

        public void BrowserForm_Resize(object sender, EventArgs e)
        {
            int right = _toolbar.ClientSize.Width;
            foreach (Button button in new[] { _closeButton, _grabButton, _goButton })
            {
                right -= button.Width + 2;
                button.Left = right;
            }
            _addressCombo.Width = Math.Max(40, right - 4);
        }

        public void AddGrabURLClickEventHandler(EventHandler handler)
        {
            _grabButton.Click += handler;
        }

        public void RemoveGrabURLClickEventHandler(EventHandler handler)
        {
            _grabButton.Click -= handler;
        }

        /// <summary>
        /// Shows the link and adds it to the visited links.
        /// </summary>
        public void NavigateToAddress(BrowserLink link)
        {
            _currentLink = link;
            if (!_visitedLinks.Exists(l => l.Url == link.Url))
            {
                link.NumberInVisited = _visitedLinks.Count;
                _visitedLinks.Add(link);
            }
            ComboText = link.Url;
            Navigate(link.Url);
        }

        /// <summary>
        /// Goes to the link, or with none to the address typed in the address box.
        /// </summary>
        public void NavigateByPressingEnter(BrowserLink link)
        {
            string address = ComboText.Trim();
            if (link == null && address.Length == 0)
                return;
            NavigateToAddress(link ?? new BrowserLink(address, address, BrowserLinkType.HyperLink, string.Empty, string.Empty));
        }

        public void StopBrowsing()
        {
            _browser.CoreWebView2?.Stop();
        }

        /// <summary>
        /// Stops the page and leaves the pane blank.
        /// </summary>
        public void StopViewing()
        {
            StopBrowsing();
            NavToBlank();
        }

        public void NavToBlank()
        {
            _currentLink = null;
            ComboText = string.Empty;
            Navigate(BlankPage);
        }

        /// <summary>
        /// Lists the selected topic's links in the address box.
        /// </summary>
        public void UpdateComboBox(bool navigate)
        {
            RemoveAllComboItems();
            if (BrowserLinks != null)
                _addressCombo.Items.AddRange(BrowserLinks.GetAllLinks());
            if (navigate && _addressCombo.Items.Count > 0)
                SetSelectedIndex(0, true);
        }

        /// <summary>
        /// Selects an entry of the address box; navigate tells whether to go there too.
        /// </summary>
        public void SetSelectedIndex(int index, bool navigate)
        {
            if (index < 0 || index >= _addressCombo.Items.Count)
                return;
            _selectingInCombo = !navigate;
            try
            {
                _addressCombo.SelectedIndex = index;
            }
            finally
            {
                _selectingInCombo = false;
            }
        }

        private void AddressCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!_selectingInCombo && _addressCombo.SelectedItem is BrowserLink link)
                NavigateToAddress(link);
        }

        public void RemoveAllComboItems()
        {
            _addressCombo.Items.Clear();
        }

        /// <summary>
        /// Lists the visited links in the address box.
        /// </summary>
        public void FillVisitedLinks()
        {
            _addressCombo.Items.AddRange(_visitedLinks.ToArray());
        }

        public bool IsComboSelected()
        {
            return _addressCombo.Focused;
        }

        public bool IsBrowserSelected()
        {
            return _browser.ContainsFocus;
        }

        public void BrowserKeyPressed(string keys)
        {
            _browser.Focus();
            SendKeys.Send(keys);
        }

        public bool IsShowingOfficeAttachment()
        {
            return _currentLink != null && _currentLink.Type == BrowserLinkType.Attachment;
        }

        /// <summary>
        /// The address the browser is at, or was last sent to.
        /// </summary>
        public string GetLocationURL()
        {
            return _browser.CoreWebView2?.Source ?? _locationUrl;
        }

        public string GetPageTitle()
        {
            string title = _browser.CoreWebView2?.DocumentTitle;
            return string.IsNullOrEmpty(title) ? (_currentLink?.Name ?? GetLocationURL()) : title;
        }

        /// <summary>
        /// The browser starts when the pane is first shown.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (Visible && _browserReady == null)
                _browserReady = StartBrowserAsync();
        }

        private async void Navigate(string url)
        {
            _locationUrl = Uri.TryCreate(url, UriKind.Absolute, out Uri uri) ? uri.AbsoluteUri : url;
            if (_browserReady == null)
                _browserReady = StartBrowserAsync();
            if (await _browserReady)
            {
                try
                {
                    _browser.CoreWebView2.Navigate(_locationUrl);
                }
                catch (ArgumentException e)
                {
                    Logger.Error("Not an address the browser can go to: " + url + " [Navigate].", e);
                }
            }
        }

        /// <summary>
        /// Starts WebView2 with the data folder. Without the WebView2 runtime it logs the error,
        /// and the pane stays empty.
        /// </summary>
        private async Task<bool> StartBrowserAsync()
        {
            try
            {
                CoreWebView2Environment environment = await CoreWebView2Environment.CreateAsync(null, DataDirectory);
                await _browser.EnsureCoreWebView2Async(environment);
                _browser.CoreWebView2.NavigationCompleted += CoreWebView2_NavigationCompleted;
                if (LoadHomePageOnInit)
                    _browser.CoreWebView2.Navigate(BlankPage);
                return true;
            }
            catch (Exception e)
            {
                Logger.Error("WebView2 could not be started [StartBrowserAsync].", e);
                return false;
            }
        }

        private void CoreWebView2_NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
        {
            _locationUrl = _browser.CoreWebView2.Source;
            OnUrlLoading?.Invoke(e.IsSuccess);
        }
    }
}
