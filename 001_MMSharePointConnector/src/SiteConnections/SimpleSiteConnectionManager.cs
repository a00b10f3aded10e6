/*
 * A user control that lists the site connections of an SPSiteConnections collection and lets the
 * user add, edit, delete, import and share them. The caller assigns SiteConnections and then calls
 * InitializeUI to fill the list. Each row's item name and Tag both hold the connection's Key,
 * which is how rows are found again in the collection for editing and removal. Adding and editing
 * open frmSimpleEditSiteConnection through two static helpers that other code can call without the
 * control. Import and Share work on XML files chosen with the file dialogs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace MMSharePointConnector.SiteConnections
{
    public partial class SimpleSiteConnectionManager : UserControl
    {
        /// <summary>
        /// Collection the control shows and edits. It stays null until the caller assigns
        /// SiteConnections, and populateConnectionList then shows an empty list.
        /// </summary>
        private SPSiteConnections _siteConnections = null;

        public SimpleSiteConnectionManager()
        {
            // loadResources must run after InitializeComponent because it overwrites the
            // placeholder texts on controls the designer creates.
            InitializeComponent();
            loadResources();
        }

        private void loadResources()
        {
            btnEditSiteConnection.Text = MMSharePointConnector.Properties.Resources.SiteConnections_Edit;
            // Column 0 is the display-name column and column 1 the URL column, in the order the
            // designer added them.
            listView1.Columns[0].Text = MMSharePointConnector.Properties.Resources.SiteConnections_HeaderName;
            listView1.Columns[1].Text = MMSharePointConnector.Properties.Resources.SiteConnections_HeaderUrl;
            btnAddSiteConnection.Text = MMSharePointConnector.Properties.Resources.SiteConnections_Add;
            btnRemoveSiteConnection.Text = MMSharePointConnector.Properties.Resources.SiteConnections_Delete;
        }

        /// <summary>
        /// Assigning a collection does not refresh the list; InitializeUI has to be called
        /// afterwards.
        /// </summary>
        public SPSiteConnections SiteConnections
        {
            get { return _siteConnections; }
            set { _siteConnections = value; }
        }

        /// <summary>
        /// Rebuilds the list from the current collection. Any exception goes to the shared handler
        /// with an initialization message instead of reaching the caller.
        /// </summary>
        public void InitializeUI()
        {
            Logging.EnteringMethod();
            try
            {
                this.populateConnectionList();
            }
            catch (Exception e)
            {
                ErrorHandling.HandleException(e,
                    Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_Initialization, Properties.Resources.General_SiteConnections), true);
            }
            finally
            {
                Logging.ExitingMethod();
            }
        }

        /// <summary>
        /// Shows the edit dialog prefilled with defaultName and defaultURL. Returns the connection
        /// the dialog built when it closes with OK, and null on cancel or error. The connection is
        /// not added to siteConnections here; btnAddSiteConnection_Click does that after this
        /// returns.
        /// </summary>
        public static SPSiteConnection PromptForNewSiteConnection(SPSiteConnections siteConnections,
            string defaultName, string defaultURL, IWin32Window parentWindow = null)
        {
            Logging.EnteringMethod();
            SPSiteConnection result = null;
            try
            {
                Logging.Log("Instantiating frmEditSiteConnection");
                using (var form = new frmSimpleEditSiteConnection(defaultName, defaultURL))
                {
                    // The dialog needs the collection to reject duplicate names and to warn about
                    // duplicate URLs.
                    form.SiteConnections = siteConnections;
                    // The dialog's owner is parentWindow when given, otherwise the shared
                    // Utils.ParentWindow.
                    if (form.ShowDialog(parentWindow ?? Utils.ParentWindow) == DialogResult.OK)
                    {
                        Logging.Log("frmEditSiteConnection result was 'OK' ");
                        result = form.SiteConnection;
                    }
                }
            }
            catch (Exception exc) 
            {
                ErrorHandling.HandleException(exc,
                    Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_CreatingSC, exc.Message), true);
            }
            finally
            {
                Logging.ExitingMethod();
            }
            return result;
        }

        /// <summary>
        /// Lets the dialog edit aSiteConnection in place and returns true only when it closes with
        /// OK. Because the object itself is changed, the caller needs just the flag to refresh its
        /// view. Errors are reported and give false.
        /// </summary>
        public static bool editSiteConnection(SPSiteConnections siteConnections, SPSiteConnection aSiteConnection, IWin32Window parentWindow = null)
        {
            Logging.EnteringMethod();
            bool result = false;
            try
            {
                using (var form = new frmSimpleEditSiteConnection())
                {
                    form.SiteConnection = aSiteConnection;
                    form.SiteConnections = siteConnections;
                    if (form.ShowDialog(parentWindow ?? Utils.ParentWindow) == DialogResult.OK)
                    {
                        Logging.Log("frmEditSiteConnection result was 'OK' ");
                        result = true;
                    }

                    Logging.Log("Returning the new site connection.");
                }
            }
            catch (Exception exc) 
            {
                ErrorHandling.HandleException(exc, 
                    Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_CreatingSC, exc.Message), true);
            }
            finally
            {
                Logging.ExitingMethod();
            }
            return result;
        }

        public void Import()
        {
            importSiteConnections();
        }

        public void Share()
        {
            shareSiteConnections();
        }

        /// <summary>
        /// Clears the rows and re-adds one per connection in collection order, passing the current
        /// row count as the insert position. Button states are then refreshed because clearing
        /// drops the selection.
        /// </summary>
        private void populateConnectionList()
        {
            this.listView1.Items.Clear();

            if (_siteConnections != null)
            {
                foreach (SPSiteConnection siteConnection in _siteConnections.Items)
                {
                    this.addSiteConnectionToList(siteConnection, listView1.Items.Count);
                }
            }
            this.updateButtonStates();
        }

        /// <summary>
        /// Inserts a row at index with the connection's Key as item name, the display name as text
        /// and image index 0. The URL is added as the second column. getListViewItem finds rows by
        /// the item name, and the remove and edit paths read the key back from Tag.
        /// </summary>
        private void addSiteConnectionToList(SPSiteConnection siteConnection, int index)
        {
            Logging.EnteringMethod();
            try
            {
                var lvi = this.listView1.Items.Insert(index, siteConnection.Key, siteConnection.DisplayName, 0);
                lvi.SubItems.Add(siteConnection.SiteUrl);
                lvi.Tag = siteConnection.Key;
            }
            finally
            {
                Logging.ExitingMethod();
            }
        }

        /// <summary>
        /// Removes a site connection by its key
        /// </summary>
        /// <param name="silent">if true, prompt is not raised</param>
        private void removeSiteConnection(string siteConnectionKey, bool silent)
        {
            // Starts at Yes so that a silent call removes without asking.
            var result = DialogResult.Yes;
            if (!silent)
                result = Elnerex.UI.Controls.MessageBox.Show(MMSharePointConnector.Properties.Resources.Msg_RemoveSC,
                    Utils.GetAppName(),
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning);

            if (result == DialogResult.Yes)
            {
                // Removes the connection from the collection first, then removes its row only if a
                // row with that key exists.
                this._siteConnections.Remove(siteConnectionKey);
                var lvi = this.getListViewItem(siteConnectionKey);
                if (lvi != null)
                    this.removeListViewItem(lvi);
            }
        }

        private ListViewItem getListViewItem(string key)
        {
            // ListView.Items[string] matches the item name, which addSiteConnectionToList set to
            // the key. It returns null when no row matches.
            return listView1.Items[key];
        }

        /// <summary>
        /// Removes a selected site connection
        /// </summary>
        /// <param name="silent">if true, prompt is not raised</param>
        private void removeSelectedSiteConnection(bool silent)
        {
            // With no selection, the user is told to select a connection and nothing is removed.
            if (Utils.GetSelectedListViewItem(listView1) == null)
            {
                UIMessaging.ShowMsg(Properties.Resources.Msg_SelectSC, Utils.GetAppName(),
                           MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            var result = DialogResult.Yes;
            if (!silent)
                result = Elnerex.UI.Controls.MessageBox.Show(MMSharePointConnector.Properties.Resources.Msg_RemoveSC,
                    Utils.GetAppName(),
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning);
            if (result == DialogResult.Yes)
            {
                // The user confirmed once for the whole selection, so each selected row is removed
                // silently by the key stored in its Tag.
                foreach (var item in this.listView1.Items)
                {
                    if (((ListViewItem)item).Selected)
                    {
                        this.removeSiteConnection((((ListViewItem)item).Tag).ToString(), true);
                    }
                }
            }
        }

        private void editSelectedSiteConnection()
        {
            var lvi = Utils.GetSelectedListViewItem(listView1);
            if (lvi == null)
            {
                UIMessaging.ShowMsg(MMSharePointConnector.Properties.Resources.Msg_SelectSC, Utils.GetAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            // The Tag holds the connection's Key, set in addSiteConnectionToList.
            editSiteConnection((lvi.Tag).ToString());
        }

        private void editSiteConnection(string siteConnectionKey)
        {
            // Does nothing if the key is no longer in the collection.
            if (_siteConnections.ContainsSiteConnectionKey(siteConnectionKey))
            {
                var siteConnection = this._siteConnections.GetSiteConnectionByKey(siteConnectionKey);
                if (editSiteConnection(_siteConnections, siteConnection, this))
                {
                    // The name may have changed, so we should reload the list.
                    var itemIndex = 0;
                    // The dialog may have given the connection a new key if its URL changed, but
                    // the row is still found by the old key held here. The old row is then
                    // replaced at its index by a row with the current key and name. If no row is
                    // found, itemIndex stays 0 and the new row is inserted at the top.
                    var lvi = this.getListViewItem(siteConnectionKey);
                    if (lvi != null)
                    {
                        itemIndex = lvi.Index;
                        this.removeListViewItem(lvi);
                    }
                    this.addSiteConnectionToList(siteConnection, itemIndex);
                }
            }
        }

        private void removeListViewItem(ListViewItem lvi)
        {
            lvi.Remove();
        }

        private void updateButtonStates()
        {
            // Edit and Delete are enabled only while at least one row is selected. Add is never
            // disabled here.
            this.btnEditSiteConnection.Enabled = listView1.SelectedItems.Count > 0;
            this.btnRemoveSiteConnection.Enabled = listView1.SelectedItems.Count > 0;
        }

        /// <summary>
        /// The import goes through AppSiteConnections rather than _siteConnections. The list is
        /// rebuilt only when the import reports success, and cancelling leaves result false. Errors
        /// are logged and shown, not thrown.
        /// </summary>
        private void importSiteConnections()
        {
            try
            {
                bool result = false;
                openFileDialog1.Title = MMSharePointConnector.Properties.Resources.SCImportDialog_Caption;
                openFileDialog1.CheckFileExists = true;
                openFileDialog1.CheckPathExists = true;
                openFileDialog1.Filter = MMSharePointConnector.Properties.Resources.SCFileDialogFilter + " (*.xml)|*.xml";
                openFileDialog1.DefaultExt = "xml";
                openFileDialog1.FileName = "";
                // Any dialog result other than Cancel counts as confirming the chosen file.
                if (openFileDialog1.ShowDialog(Utils.ParentWindow) != DialogResult.Cancel)
                {
                    result = AppSiteConnections.ImportSiteConnections(openFileDialog1.FileName);
                }

                if (result)
                {
                    // the displayNames may have changed, so reload the list
                    this.populateConnectionList();
                }
            }
            catch (Exception e) 
            {
                var msg = Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_ImportingSCs, e.Message);
                Logging.LogError(msg);
                UIMessaging.ShowErrorMsg(msg);
            }
        }

        private void shareSiteConnections()
        {
            try 
            {
                // A null collection and an empty one both get the nothing-to-share message instead
                // of a save dialog.
                if (_siteConnections == null || _siteConnections.Items.Count == 0)
                {
                    UIMessaging.ShowMsg(Properties.Resources.Msg_NoSiteConnectionsToShare, this);
                }
                else
                {
                    saveFileDialog1.Title = MMSharePointConnector.Properties.Resources.SCExportDialog_Caption;
                    saveFileDialog1.AddExtension = true;
                    saveFileDialog1.Filter = MMSharePointConnector.Properties.Resources.SCFileDialogFilter + " (*.xml)|*.xml";
                    saveFileDialog1.FilterIndex = 0;
                    saveFileDialog1.DefaultExt = "xml";
                    // Suggests SiteConnections.xml on the desktop, and asks before overwriting an
                    // existing file.
                    saveFileDialog1.FileName = "SiteConnections.xml";
                    saveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                    saveFileDialog1.OverwritePrompt = true;
                    saveFileDialog1.ValidateNames = true;
                    if (saveFileDialog1.ShowDialog(Utils.ParentWindow) != DialogResult.Cancel)
                    {
                        // Copies the stored connections file from disk rather than writing
                        // _siteConnections. User data is then cleared from the copy only, and only
                        // if the copy exists.
                        Utils.CopyFile(MMUtils.GetSiteConnectionsFilePath(), saveFileDialog1.FileName);
                        // Remove all user data from the site connections.
                        if (System.IO.File.Exists(saveFileDialog1.FileName))
                            SPSiteConnections.ClearUserData(saveFileDialog1.FileName);
                    }
                }
            }
            catch (Exception e) 
            {
                var msg = Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_SharingSCs, e.Message);
                Logging.LogError(msg);
                UIMessaging.ShowErrorMsg(msg);
            }
        }

        private void listView1_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.updateButtonStates();
        }
        private void btnAddSiteConnection_Click(object sender, EventArgs e)
        {
            // Starts the dialog with empty defaults and this control as owner. If the new
            // connection's last connection attempt did not succeed, the user must answer Yes to
            // add it anyway. Only then is it added to the collection and appended as a row.
            var result = SimpleSiteConnectionManager.PromptForNewSiteConnection(_siteConnections, string.Empty, string.Empty, this);
            if (result != null)
            {
                var bContinue = true;
                if (!result.WasLastConnectionSuccessful)
                    bContinue = UIMessaging.AskYesNo(MMSharePointConnector.Properties.Resources.Msg_AddNonAuthenticatedSite) == DialogResult.Yes;
                if (bContinue)
                {
                    _siteConnections.AddSiteConnection(result, false);
                    this.addSiteConnectionToList(result, listView1.Items.Count);
                }
            }
        }

        private void btnRemoveSiteConnection_Click(object sender, EventArgs e)
        {
            this.removeSelectedSiteConnection(false);
        }

        private void btnEditSiteConnection_Click(object sender, EventArgs e)
        {
            this.editSelectedSiteConnection();
        }

        //ref: http://www.codeproject.com/cs/design/EasyUIDesign.asp
        private void ScaleListViewColumns(ListView listview, SizeF factor)
        {
            // Each header width is multiplied by the horizontal factor and rounded. For example,
            // 129 at factor 1.5 gives 193.5, which Math.Round's default to-even rounding makes
            // 194.
            foreach (ColumnHeader header in listview.Columns)
            {
                header.Width = (int)Math.Round(header.Width * factor.Width);
            }
        }
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            // Base scaling runs first, then the column widths are scaled with the same factor.
            base.ScaleControl(factor, specified);
            ScaleListViewColumns(listView1, factor);
        }

    }
}
