/*
 * A modal dialog that creates or edits one SPSiteConnection from a display name, a URL and a
 * Windows-credentials checkbox. OK checks the name, normalizes and checks the URL, then writes the
 * values into the connection. It also keeps the application's custom resource list registration in
 * line with the URL and stores the collection. When authentication is started, the form disables
 * itself and closes with OK only when the connection raises AuthenticationFinished. While open,
 * the form stands in as Utils.ParentWindow and puts the previous window back when it closes or is
 * disposed.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using MMSharePointConnector.Properties;

namespace MMSharePointConnector.SiteConnections
{
    public partial class frmSimpleEditSiteConnection : Form
    {
        /// <summary>
        /// Null for a new connection; btnOK_Click creates one after validation passes.
        /// </summary>
        private SPSiteConnection _siteConnection = null;
        private SPSiteConnections _siteConnections = null;
        /// <summary>
        /// The window that was Utils.ParentWindow before onLoad, put back on close or dispose.
        /// </summary>
        private IWin32Window _currentAppWindow = null;

        public frmSimpleEditSiteConnection()
        {
            InitializeComponent();
            loadResources();
        }

        /// <summary>
        /// Used for new connections. The defaults go into the text boxes after the resource texts
        /// are loaded.
        /// </summary>
        public frmSimpleEditSiteConnection(string defaultName, string defaultURL)
        {
            InitializeComponent();
            loadResources();
            this.txtSiteName.Text = defaultName;
            this.txtSiteURL.Text = defaultURL;
        }

        public SPSiteConnections SiteConnections
        {
            get { return _siteConnections; }
            set { _siteConnections = value; }
        }

        /// <summary>
        /// Assigning a connection copies its values into the controls at once. A form with no
        /// connection assigned is treated as creating a new one.
        /// </summary>
        public SPSiteConnection SiteConnection
        {
            get { return _siteConnection; }
            set
            {
                _siteConnection = value;
                modelToUI();
            }
        }

        /// <summary>
        /// Blank or whitespace-only names fail. The unchanged name of the connection being edited
        /// passes without a uniqueness check, so it does not clash with itself. Any other name
        /// already in the collection fails. Each failure shows its own warning.
        /// </summary>
        private bool isSiteNameValid(string siteDisplayName)
        {
            bool isValid = true;
            // make sure the user entered a display name.
            if (Utils.IsBlank(siteDisplayName.Trim()))
            {
                isValid = false;
                Elnerex.UI.Controls.MessageBox.Show(Resources.Msg_EnterSCName, Utils.GetAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else
            {
                // Site name selected
                if (_siteConnection != null && _siteConnection.DisplayName == siteDisplayName)
                {
                    // current site connection and unchanged display name
                    isValid = true;
                }
                else
                {
                    // Existing connection is not selected.
                    if (_siteConnections.ContainsSiteConnectionName(siteDisplayName))
                    {
                        isValid = false;
                        Elnerex.UI.Controls.MessageBox.Show(Utils.StringFormat(Resources.Msg_EnterUniqueSCName, siteDisplayName), Utils.GetAppName(),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
            }

            return isValid;
        }

        /// <summary>
        /// A URL rejected by IsValidUrl fails without a message from this method. An edited
        /// connection's unchanged URL passes. Otherwise the first other connection with the same
        /// URL is looked up, excluding the one being edited. A duplicate fails only if the user
        /// answers No to the warning. Exceptions show an invalid-URL error and fail.
        /// </summary>
        private bool isSiteUrlValid(string siteUrl)
        {
            bool bValid = true;
            try
            {
                SPSiteConnection sc = null;
                // test if this is a valid sharepoint URL
                if (!SPSiteConnections.IsValidUrl(siteUrl, false))
                    // bail out
                    bValid = false;
                else                
                {
                    if (_siteConnection != null)
                    {
                        if (_siteConnection.SiteUrl == siteUrl)
                            // this url exists in the current connection!
                            bValid = true;
                        else
                            sc = _siteConnections.GetSiteConnectionsByUrl(siteUrl, true).Cast<SPSiteConnection>().FirstOrDefault(x => x.Key != _siteConnection.Key);
                    }
                    else
                        // this is an empty connection. 
                        sc = _siteConnections.GetSiteConnectionsByUrl(siteUrl, true).Cast<SPSiteConnection>().FirstOrDefault();

                    if (sc != null)
                    {
                        // This connection already exists, prompt the user if they mean to continue or cancel
                        bValid = Elnerex.UI.Controls.MessageBox.Show(Utils.StringFormat(Resources.Msg_DuplicateUrls, sc.DisplayName),
                            Utils.GetAppName(), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes;
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, Resources.ErrMsg_InvalidSiteUrl);
                UIMessaging.ShowErrorMsg(Resources.ErrMsg_InvalidSiteUrl);
                bValid = false;
            }
            return bValid;
        }

        private void loadResources()
        {
            this.Text = Resources.FormSCEdit_Caption;
            grpSiteConnectionInfo.Text = Resources.FormSCEdit_Header;
            lblDisplayNamePrompt.Text = Resources.FormSCEdit_DisplayNamePrompt;
            lblUrlPrompt.Text = Resources.FormSCEdit_UrlPrompt;
            btnOK.Text = Resources.General_ButtonOK;
            btnCancel.Text = Resources.General_ButtonCancel;
            chkTryWindowsCredentials.Text = Resources.FormSCEdit_TryWindowsCredentials;
        }

        private void modelToUI()
        {
            txtSiteName.Text = _siteConnection.DisplayName;
            txtSiteURL.Text = _siteConnection.SiteUrl;
            this.chkTryWindowsCredentials.Checked = this._siteConnection.TryWindowsCredentialsFirst;
        }

        /// <summary>
        /// The name is checked before the URL. The URL is normalized before validation so that
        /// validation and storage use the same form. A new connection object is created only after
        /// both checks pass. Any exception closes the dialog with Cancel.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            try
            {
                string siteName = txtSiteName.Text;
                if (isSiteNameValid(siteName))
                {
                    string url = O365Comm.Utilities.General.NormalizeSiteUrl(txtSiteURL.Text);
                    if (isSiteUrlValid(url))
                    {
                        bool isNew = (_siteConnection == null);
                        if (isNew)
                        {
                            _siteConnection = new SPSiteConnection();
                        }

                        // A true result means authentication is running, so the form stays open
                        // but disabled until siteConnection_AuthenticationFinished closes it.
                        // Otherwise it closes with OK at once.
                        if (updateSiteConnection(_siteConnection, siteName, url, chkTryWindowsCredentials.Checked, isNew))
                            this.Enabled = false; // await authentication completion
                        else
                        {
                            DialogResult = DialogResult.OK;
                            this.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex);
                DialogResult = DialogResult.Cancel;
                this.Close();
            }
        }

        private bool updateSiteConnection(SPSiteConnection siteConnection, string siteName, string siteUrl, 
            bool tryWindowsCredentialsFirst, bool isNewConnection)
        {
            string oldSiteUrl = siteConnection.SiteUrl.ToLowerInvariant();
            if (siteConnection.SiteUrl != siteUrl && !isNewConnection)
                siteConnection.RegenerateKey();
            siteConnection.DisplayName = siteName;
            siteConnection.SiteUrl = siteUrl;
            siteConnection.UpdateNameOnNextConnection = false;
            siteConnection.TryWindowsCredentialsFirst = tryWindowsCredentialsFirst;
            string newSiteUrl = siteConnection.SiteUrl.ToLowerInvariant();
            bool bReauth = false; 
            var crm = MMAppContext.Instance.MMApp.CustomResourcesManager;
            // There are three cases. If the old URL is registered and the URL changed, the old
            // list is unregistered and the new one registered if absent, and only that
            // re-authenticates. If the old URL is registered and unchanged, only the list's
            // display name is updated. If the old URL is not registered, the new URL's list is
            // renamed or registered, and authentication always follows.
            if (crm.IsResourceListRegistered(oldSiteUrl))
            {
                if (!string.Equals(oldSiteUrl, newSiteUrl))
                {
                    // Unregister the old site connection
                    crm.UnregisterResourceList(oldSiteUrl);
                    // register the new resource list.
                    if (!crm.IsResourceListRegistered(newSiteUrl))
                    {
                        crm.RegisterResourceList(newSiteUrl, siteName);
                        bReauth = true;
                    }
                }
                else
                    //Update the DisplayName
                    crm.GetResourceList(oldSiteUrl).DisplayName = siteName;
            }
            else
            {
                // Site Connection is new or url changed
                if (crm.IsResourceListRegistered(newSiteUrl))
                    crm.GetResourceList(newSiteUrl).DisplayName = siteName;
                else
                    crm.RegisterResourceList(newSiteUrl, siteName);

                // Authenticate new connections
                bReauth = true;
            }

            // authenticate new sites.
            if (bReauth)
            {
                // The handler is attached before Authenticate is called so that a completion
                // raised during the call is not missed.
                siteConnection.AuthenticationFinished += siteConnection_AuthenticationFinished;
                siteConnection.Authenticate(_siteConnections, false);
            }

            SPSiteConnections.Store(_siteConnections);
            return bReauth; // this will tell it the caller to async wait for authentication.
        }

        /// <summary>
        /// Detaches itself so that each subscription runs once. The closing steps are marshalled to
        /// the UI thread with Invoke when the event arrives from another thread. They re-enable the
        /// form and close it with OK.
        /// </summary>
        void siteConnection_AuthenticationFinished(object Sender)
        {
            (Sender as SPSiteConnection).AuthenticationFinished -= siteConnection_AuthenticationFinished;
            Action act = new Action(() =>
                    {
                        this.Enabled = true;
                        this.DialogResult = DialogResult.OK;
                        this.Close();
                    }
                );
            // if from a non-UI thread, InvokeRequired = true, so we use .Invoke
            if (this.InvokeRequired) 
                this.Invoke(act);
            else
                // if from the UI thread, then invoke directly
                act();
        }
        
        private void onLoad(object sender, EventArgs e)
        {
            // Saves the current owner window and makes this form the owner for dialogs opened
            // while it is shown.
            _currentAppWindow = Utils.ParentWindow;
            Utils.ParentWindow = this;
        }

        private void onClosed(object sender, FormClosedEventArgs e)
        {
            // Set the MindManager window as the owner of the dialog
            Utils.ParentWindow = _currentAppWindow;
        }

        protected override void Dispose(bool disposing)
        {
            // Restores the saved owner only if it still points at this form. This covers a form
            // disposed without onClosed having run.
            if (Utils.ParentWindow == this)
            {
                // Set the MindManager window as the owner of the dialog
                Utils.ParentWindow = _currentAppWindow;
            }
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
