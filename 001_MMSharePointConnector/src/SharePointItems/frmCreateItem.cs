/*
 * A dialog that lets the user pick a SharePoint site in the site browser, then one of that site's
 * lists whose type is in ListTypes, and optionally register a new site connection by URL. Choosing
 * a site cancels any retrieval still running for the previously started site. It then either
 * refills the list view from a cached successful retriever or restarts an 800 ms timer whose tick
 * launches an SPListsRetriever keyed by the site's URI string; the retriever's ExecutionFinished
 * handler fills the view. Callers set ListTypes, FormMode and IsFolder before the form loads,
 * because Load reads them once, and then read SelectedList and IncludeSubTopics afterwards.
 * FormClosing disposes every cached retriever and the site browser.
 */
namespace MMSharePointConnector.SharePointItems
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.Linq;
  using System.Windows.Forms;
  using View = System.Windows.Forms.View;
  using DraraVan.Utilities;
  using MMSharePointConnector.Commands;
  using MMSharePointConnector.Properties;
  using MMSharePointConnector.SiteConnections;
  using MMSharePointConnector.UI_Components;
  using O365Comm.Connectors;
  using O365Comm.Utilities;

  public class frmCreateItem : Form
  {
    #region Public Types

    /// <summary>
    /// Only NoSource hides the topic scope panel, and only UseTopicAsSource makes OK simply close.
    /// Unknown therefore shows the panel, uses the plain OK caption, and opens the create page like
    /// NoSource.
    /// </summary>
    public enum CreateItemMode
    {
      Unknown,
      NoSource,
      UseTopicAsSource
    }

    #endregion

    #region Instance (Private) Variables

    private SPSiteConnections _siteConnections;
    private bool _isFolder;
    /// <summary>
    /// The default mode shows the topic scope panel, and OK then just closes with the chosen list.
    /// </summary>
    private CreateItemMode _formMode = CreateItemMode.UseTopicAsSource;

    private Site _selectedSite;
    private List _selectedList;
    /// <summary>
    /// Lists are shown only if their type appears here, so an empty list shows nothing but the "no
    /// lists found" placeholder.
    /// </summary>
    private List<List.ListTypes> _listTypes = new List<List.ListTypes>();

    /// <summary>
    /// The timer is created lazily by startSelectSiteTimer and debounces site selection so that
    /// only the last quick selection triggers a retrieval.
    /// </summary>
    private Timer _siteConnectTimer;
    private int _siteConnectDelayInMilliSeconds = 800;
    /// <summary>
    /// The cache of retrievers is keyed by SPUtils.GetSiteUriString, so returning to a site whose
    /// retrieval succeeded needs no new request.
    /// </summary>
    private SortedList<string, SPListsRetriever> _listRetrievers = new SortedList<string, SPListsRetriever>();
    /// <summary>
    /// Holds the key of the retrieval most recently started. retrieveLists skips a site equal to
    /// it, so it is cleared whenever that retrieval fails, is cancelled or cannot start, which lets
    /// the site be retried.
    /// </summary>
    private string _lastSiteUri = string.Empty;

    /// <summary>
    /// Holds the value of Utils.ParentWindow saved in Load and restored in FormClosed.
    /// </summary>
    private IWin32Window _currentAppWindow;

    #endregion

    #region Construction / Destruction, etc.

    /// <summary>
    /// This will use the default options (see properties) but no SharePoint
    /// data will be retrieved until the SharePointConnections set.
    /// </summary>
    public frmCreateItem()
    {
      // Needs to be set before designer code is run
      Font = Utils.GetDefaultDialogFont();

      InitializeComponent();

      Utils.SetSPAIFormIcon(this, false);
    }

    #endregion

    #region Public Instance Properties

    /// <summary>
    /// Assigning SharePoint Connections will cause the Site Browser and the
    /// List Browser to populate.
    /// </summary>
    public SPSiteConnections SiteConnections
    {
      get { return _siteConnections; }

      set
      {
        // Every assignment reloads the site browser, even the same object again, and OK stays
        // disabled until a list is picked.
        _siteConnections = value;

        btnOK.Enabled = false;
        loadSites();
      }
    }

    /// <summary>
    /// Only Lists of the types provided will be shown. Any Sites with nothing
    /// of these types will not be shown.
    /// </summary>
    public List<List.ListTypes> ListTypes
    {
      get { return _listTypes; }
      // Column layout and the list prompt are fixed from this value during Load, so replacing it
      // afterwards changes only which lists populateLists accepts.
      set { _listTypes = value; }
    }

    /// <summary>
    /// The <see cref="Site"/> selected, or null if no *site* is selected.
    /// </summary>
    public Site SelectedSite
    {
      get { return _selectedSite; }
    }

    /// <summary>
    /// The <see cref="List"/> selected, or <see langword="null"/> if no
    /// *list/library* is selected.
    /// </summary>
    public List SelectedList
    {
      get { return _selectedList; }
    }

    public bool IncludeSubTopics
    {
      get
      {
        // The designer checks the "selected topics only" button, so this is false unless the user
        // switches it.
        return rbtnSelectedTopicsAndSubTopics.Checked;
      }
    }

    public CreateItemMode FormMode
    {
      get { return _formMode; }
      set { _formMode = value; }
    }

    public bool IsFolder
    {
      get { return _isFolder; }
      set
      {
        _isFolder = value;
        // loadResources re-runs this setter after writing the default title, so the folder title
        // survives resource loading.
        lblStageLongTitle.Text = _isFolder ? Resources.Dialog_CreateFolder_Title : Resources.Dialog_CreateItem_Title;
      }
    }

    #endregion


    #region List Retriever Event Handlers

    /// <summary>
    /// Only appends items, so callers clear lstListItems first. A null retriever, or one with no
    /// visible matching lists, leaves the view empty, and a tagless placeholder is added, which
    /// getSelectedListCount treats as no selection.
    /// </summary>
    private void populateLists(SPListsRetriever aListRetriever)
    {
      if (aListRetriever != null)
      {
        lstListItems.View = View.Details;

        foreach (List list in aListRetriever.Site.Lists)
        {
          if (list.Hidden)
            continue;

          if (_listTypes.Any(type => list.ListType == type))
          {
            ListViewItem newItem = new ListViewItem();
            newItem.Tag = list;

            // After udpateListDisplay drops the type column, only the name column remains, so the
            // name becomes the item text; with two columns the type leads and the name is a
            // subitem.
            if (lstListItems.Columns.Count > 1)
            {
              newItem.Text = SPUtils.GetListTypeDisplay(list.ListType);
              newItem.SubItems.Add(list.DisplayName);
            }
            else
            {
              newItem.Text = list.DisplayName;
            }

            lstListItems.Items.Add(newItem);
          }
        }
      }

      if (lstListItems.Items.Count == 0)
      {
        ListViewItem newItem = new ListViewItem();
        // With exactly one allowed type the message names it; otherwise a blank is formatted into
        // the message.
        if (_listTypes.Count == 1)
        {
          newItem.Text = Utils.StringFormat(Resources.NoFoundLists, SPUtils.GetListTypeDisplay(_listTypes[0]));
        }
        else
        {
          newItem.Text = Utils.StringFormat(Resources.NoFoundLists, " ");
        }

        lstListItems.Items.Add(newItem);

        // This disables the header which is "Name" and !Current view
        lstListItems.View = View.Tile;
      }
    }

    /// <summary>
    /// Detaches itself so that a cached retriever re-executed later, which retrieveLists
    /// re-subscribes, does not raise this handler twice.
    /// </summary>
    private void _listRetriever_ExecutionFinished(object Sender)
    {
      try
      {
        SPListsRetriever listRetriever = Sender as SPListsRetriever;
        listRetriever.ExecutionFinished -= _listRetriever_ExecutionFinished;
        // A real failure for the current site clears _lastSiteUri so that selecting the site again
        // retries instead of being skipped; cancellations show no error.
        if (!listRetriever.Success && !listRetriever.Cancelled && listRetriever.Key == _lastSiteUri)
          _lastSiteUri = string.Empty;
        if (listRetriever.Success)
        {
          populateLists(listRetriever);
        }
        else if (!listRetriever.Cancelled && listRetriever.Errors != null)
        {
          UIMessaging.ShowErrorMsg(ErrorHandling.GetErrorSummary(listRetriever.Errors));
        }
      }
      catch (Exception ex)
      {
        UIMessaging.ShowErrorMsg(Resources.ErrMsg_ReadingSPLists + "  " + ex.Message);
      }
    }

    #endregion


    #region UI Event Handlers

    #region Form Buttons

    /// <summary>
    /// btnOK stays disabled until a real list is selected, so _selectedList is normally set here.
    /// </summary>
    private void btnOK_Click(object sender, EventArgs e)
    {
      if (_selectedList != null)
      {
        // In topic mode the caller does the sending, so the dialog only closes and exposes
        // SelectedList.
        if (_formMode == CreateItemMode.UseTopicAsSource)
        {
          closeDialog();
          return;
        }

        // CreateUri is available because ReadSchema ran when the list was selected.
        Uri createItemUri = SharePoint.BuildCreateUri(_selectedList.CreateUri, null, _isFolder);
        if (MMAppContext.Instance.EmbeddedBrowser.IsBrowserAddInEnabled)
        {
          MMAppContext.Instance.EmbeddedBrowser.InvokeMMBrowser(createItemUri);
        }
        else
        {
          Utils.OpenInExternalBrowser(createItemUri);
        }
        closeDialog();
      }

    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
      closeDialog();
    }

    #endregion  // /Form Buttons

    /// <summary>
    /// Fires once per restart because it stops itself, and it retrieves for whichever site is
    /// selected at that moment.
    /// </summary>
    private void _siteConnectTimer_Tick(object sender, EventArgs e)
    {
      if (_siteConnectTimer != null)
      {
        _siteConnectTimer.Stop();
        if (_selectedSite != null)
          retrieveLists();
      }
    }

    private void spSiteBrowser1_SiteSelected(object Sender, Site selectedSite)
    {
      // Reads the browser's current selection rather than the parameter; a null selection leaves
      // the list view untouched.
      _selectedSite = spSiteBrowser.SelectedSite;
      if (_selectedSite != null)
      {
        // Cancellation comes first, so a slow retrieval for the previous site cannot fill the view
        // after the switch.
        cancelCurrentRetrieval();

        // Check to se if this site has ben retrieved before
        if (_listRetrievers.ContainsKey(SPUtils.GetSiteUriString(_selectedSite)))
        {
          SPListsRetriever listRetriever = _listRetrievers[SPUtils.GetSiteUriString(_selectedSite)];
          lstListItems.Items.Clear();
          btnOK.Enabled = false;

          // A retriever that did not succeed, for instance one that failed, is retried through the
          // debounce timer rather than immediately.
          if (listRetriever.Success)
          {
            populateLists(listRetriever);
          }
          else
          {
            startSelectSiteTimer();
          }
        }
        else
        {
          startSelectSiteTimer();
        }

      }
    }

    private void frmCreateItem_FormClosing(object sender, FormClosingEventArgs e)
    {
      // Retrievers are torn down while the form still exists; the parent window is restored later
      // in FormClosed.
      dispose();
    }

    private void frmCreateItem_Load(object sender, EventArgs e)
    {
      try
      {
        _currentAppWindow = Utils.ParentWindow;
        // While the dialog is open, code that reads Utils.ParentWindow gets this form.
        Utils.ParentWindow = this;

        // loadResources must run before udpateListDisplay because it writes Columns[1].Text, which
        // would be out of range once the type column is removed.
        loadResources();
        updateFormMode(_formMode);
        udpateListDisplay();
        updateButtonFocus();
      }
      catch (Exception ex)
      {
        // Load failures are only logged, so the dialog still opens with whatever was set up.
        Logging.LogException(ex, "Error loading Create Item dialog.");
      }
    }

    private void frmCreateItem_FormClosed(object sender, FormClosedEventArgs e)
    {
      Utils.ParentWindow = _currentAppWindow;
    }

    #endregion

    private void lstListItems_SelectedIndexChanged(object sender, EventArgs e)
    {
      // Ignores clicks on the placeholder and empty selections.
      if (getSelectedListCount() > 0)
      {
        ListViewItem listItem = lstListItems.SelectedItems[0];
        _selectedList = listItem.Tag as List;

        if (_selectedList != null)
          // Need to know the create URL and it is info not in the branded data
          _selectedList.ReadSchema();

        btnOK.Enabled = true;
      }
    }

    private void spSiteBrowser1_Load(object sender, EventArgs e)
    {

    }


    /// <summary>
    /// MultiSelect is false, so the result is 0 or 1, and a lone item without a Tag (the
    /// placeholder) counts as 0.
    /// </summary>
    private int getSelectedListCount()
    {
      if (lstListItems.SelectedItems.Count == 0)
        return 0;

      if ((lstListItems.SelectedItems.Count == 1) && (lstListItems.SelectedItems[0].Tag == null))
        return 0;

      return lstListItems.SelectedItems.Count;
    }

    private void txtNewSCUrl_TextChanged(object sender, EventArgs e)
    {
      // Whitespace-only text keeps Add disabled; clearing the box after a successful add disables
      // it again.
      btnAddNewSC.Enabled = (txtNewSCUrl.Text.Trim().Length > 0);
    }

    private void btnAddNewSC_Click(object sender, EventArgs e)
    {
      try
      {
        DialogResult proceedResult = DialogResult.Yes;
        string siteUrl = txtNewSCUrl.Text.Trim();
        siteUrl = General.NormalizeSiteUrl(siteUrl);
        // Shows the normalized URL in the box. An invalid URL then does nothing further and gives
        // no message.
        txtNewSCUrl.Text = siteUrl;

        if (SPSiteConnections.IsValidUrl(siteUrl, false))
        {
          SPSiteConnection existingConnection = null;
          if (AppSiteConnections.Connections.ContainsSiteConnectionUrl(siteUrl, true))
          {
            existingConnection = AppSiteConnections.Connections.GetSiteConnectionByUrl(siteUrl);
            // A duplicate URL asks for confirmation, naming the existing connection; answering No
            // stops here.
            proceedResult = UIMessaging.AskYesNo(Utils.StringFormat(Resources.Msg_DuplicateUrls, existingConnection.DisplayName));
          }

          if (proceedResult == DialogResult.Yes)
          {
            SPSiteConnection newSiteConnection = new SPSiteConnection(string.Empty, siteUrl);
            newSiteConnection.AuthenticationFinished += newSiteConnection_AuthenticationFinished;
            // Authentication completes asynchronously in newSiteConnection_AuthenticationFinished.
            newSiteConnection.Authenticate(AppSiteConnections.Connections, true);
          }
        }
      }
      catch (Exception ex)
      {
        Logging.LogException(ex, "Error authenticating Site Connection in SPAI wizard.");
        UIMessaging.ShowErrorMsg(Resources.ErrMsg_CreatingSC + "  " + ex.Message);
      }
    }

    private void newSiteConnection_AuthenticationFinished(object Sender)
    {
      try
      {
        bool proceed = true;
        SPSiteConnection siteConnection = Sender as SPSiteConnection;
        siteConnection.AuthenticationFinished -= newSiteConnection_AuthenticationFinished;

        // If authentication fails, the user may still add the site, and its display name is set to
        // the URL whatever the answer.
        if (!siteConnection.WasLastConnectionSuccessful)
        {
          DialogResult proceedResult = UIMessaging.AskYesNo(Resources.Msg_AddNonAuthenticatedSite);

          siteConnection.DisplayName = siteConnection.SiteUrl;
          proceed = (proceedResult == DialogResult.Yes);
        }

        if (proceed)
        {
          // The connection is added to the application's connections, persisted with Store, then
          // shown in the site browser. Clearing the box disables Add through TextChanged.
          AppSiteConnections.Connections.AddSiteConnection(siteConnection, false);

          AppSiteConnections.Store();

          // Make new connections visible through to Site Browser
          spSiteBrowser.AddSiteConnection(siteConnection);
          txtNewSCUrl.Text = string.Empty;
        }
      }
      catch (Exception ex)
      {
        Logging.LogException(ex, "Error authenticating Site Connection in SPAI wizard.");
        UIMessaging.ShowErrorMsg(Resources.ErrMsg_CreatingSC + "  " + ex.Message);
      }
    }


    // Cancels retrieval of lists if retrieving. Called when selecting a site while
    // a previous site is being retrieved.
    private void cancelCurrentRetrieval()
    {
      // Only the retriever for _lastSiteUri is considered. A finished one stays cached, while an
      // executing one is cancelled, disposed and removed so that a later visit starts afresh.
      if ((!Utils.IsBlank(_lastSiteUri)) && (_listRetrievers.Count > 0 && _listRetrievers.ContainsKey(_lastSiteUri)))
      {
        var listRetriever = _listRetrievers[_lastSiteUri];

        if (listRetriever.IsExecuting)
        {
          listRetriever.Cancel();
          disposeListRetriever(listRetriever, true);

          _lastSiteUri = string.Empty;
        }
      }
    }

    // Initialize the dialog to defaults
    private void initializeDialog()
    {
      btnOK.Enabled = false;
    }

    // Show the topic scope panel only when topics are the source.
    private void updateFormMode(CreateItemMode newMode)
    {
      // Every mode except NoSource, Unknown included, shows and raises the scope panel.
      if (_formMode == CreateItemMode.NoSource)
      {
        pnlHeaderSendTopic.Visible = false;
        return;
      }

      pnlHeaderSendTopic.Visible = true;
      pnlHeaderSendTopic.BringToFront();
    }

    // Only show the name column if showing more than one type of list. When showing
    // only one list per site connection, this makes the name the first column.
    private void udpateListDisplay()
    {
      // With a single type, column 0 (type) is removed so the name column stands alone. This runs
      // once from Load, since calling it again would remove the name column.
      if (_listTypes.Count == 1)
      {
        lstListItems.Columns.RemoveAt(0);
        lstListItems.HeaderStyle = ColumnHeaderStyle.None;
      }
    }

    private void updateButtonFocus()
    {
      // In topic mode the scope choice gets focus; otherwise focus goes to the new-site URL box.
      if (_formMode == CreateItemMode.UseTopicAsSource)
      {
        pnlHeaderSendTopic.Focus();
        rbtnSelectedTopicsOnly.Focus();
      }
      else
      {
        txtNewSCUrl.Focus();
      }
    }

    // Retrieve strings for all the visible elements in the dialog.
    private void loadResources()
    {
      lblStageLongTitle.Text = Resources.Dialog_CreateItem_Title;
      IsFolder = _isFolder;

      lblSitePrompt.Text = Resources.SPListViewBrowser_ChooseSite;
      btnCancel.Text = Resources.General_ButtonCancel;
      lstListItems.Columns[0].Text = Resources.SPListSelector_TypeHeader;
      lstListItems.Columns[1].Text = Resources.SPListSelector_ListHeader;

      // New Site Connection Panel
      btnAddNewSC.Text = Resources.Wiz_SelectMultipleSites_AddNew;
      lblEnterAddress.Text = Resources.Wiz_SelectMultipleSites_EnterNewAddress;

      // Scope Panel
      lblScopeHeader.Text = Resources.Dialog_CreateItem_ScopeHeader;
      rbtnSelectedTopicsOnly.Text = Resources.Dialog_CreateItem_ScopeSelectedOnly;
      rbtnSelectedTopicsAndSubTopics.Text = Resources.Dialog_CreateItem_ScopeSelectedAndSubItems;

      // The OK caption and window caption follow the mode, with topic mode labelling OK as send.
      if (_formMode == CreateItemMode.UseTopicAsSource)
      {
        btnOK.Text = Resources.Dialog_CreateItem_SendButton;
        Text = Resources.Dialog_CreateItem_TitleSendTo;
      }
      else
      {
        btnOK.Text = Resources.General_ButtonOK;
        Text = Resources.Dialog_CreateItem_Title;
      }

      // A single allowed type is named in the list prompt.
      if ((_listTypes != null) && (_listTypes.Count == 1))
      {
        string listType = SPUtils.GetListTypeDisplay(_listTypes[0]);
        lblListPrompt.Text = Utils.StringFormat(Resources.SPListViewBrowser_ListPromptWithType, listType);
      }
      else
      {
        lblListPrompt.Text = Resources.SPListViewBrowser_Prompt;
      }
    }

    private void closeDialog()
    {
      Close();
    }

    private void loadSites()
    {
      // Triggered by the SiteConnections setter, not by Load.
      spSiteBrowser.LoadSiteConnections(_siteConnections);
    }

    // Retrieve list information from all SharePoint Site Connections and populate the 
    // Lists tree.
    private void retrieveLists()
    {
      // Skipped when no site is selected or the site equals _lastSiteUri. For example, selecting A
      // starts A and sets _lastSiteUri to A, so a second tick for A does nothing until a failure
      // clears it.
      SPListsRetriever listRetriever = null;
      try
      {
        Site site = SelectedSite;
        string siteUri = SPUtils.GetSiteUriString(site);

        if ((site != null) && (siteUri != _lastSiteUri))
        {
          // Clear then add lists back in. The new lists returned are not same instances
          // as the connection due to schema reading.
          lstListItems.Items.Clear();
          btnOK.Enabled = false;

          if (_listRetrievers.ContainsKey(siteUri))
          {
            listRetriever = _listRetrievers[siteUri];
            // Remove-then-add keeps exactly one subscription on a reused cached retriever.
            listRetriever.ExecutionFinished -= _listRetriever_ExecutionFinished;
            listRetriever.ExecutionFinished += _listRetriever_ExecutionFinished;
          }
          else
          {
            listRetriever = new SPListsRetriever(site);
            listRetriever.Key = siteUri;
            listRetriever.ExecutionFinished += _listRetriever_ExecutionFinished;
            _listRetrievers.Add(siteUri, listRetriever);
          }

          // Execute(true) returning false means nothing started, so the retriever is disposed and
          // removed from the cache and the key cleared.
          if (!listRetriever.Execute(true))
          {
            disposeListRetriever(listRetriever, true);
            _lastSiteUri = string.Empty;
          }
          else
          {
            _lastSiteUri = siteUri;
          }
        }
      }
      catch (Exception ex)
      {
        UIMessaging.ShowErrorMsg(Resources.ErrMsg_ReadingSPLists + "  " + ex.Message);
        // listRetriever is still null if the exception came before one was obtained.
        disposeListRetriever(listRetriever, true);
      }
    }

    // Start a timer to delay retrieval. This can help reduce needless requests when 
    // scrolling through a site. Each scroll resets the timer and only when the 
    // timer finally frees does retrieval occur.
    private void startSelectSiteTimer()
    {
      if (_siteConnectTimer == null)
      {
        _siteConnectTimer = new Timer();
        _siteConnectTimer.Tick += _siteConnectTimer_Tick;
      }

      // Stopping before starting restarts the 800 ms countdown, so selections less than 800 ms
      // apart yield one tick for the last site.
      _siteConnectTimer.Stop();
      _siteConnectTimer.Interval = _siteConnectDelayInMilliSeconds;
      _siteConnectTimer.Start();
    }

    // Kind of a Dispose(), but it can be called from FormClosing before this form 
    // is fully closed/disposed.
    private void dispose()
    {
      try
      {
        // Exceptions are logged and swallowed so that closing is never blocked.
        disposeListRetrievers();
        spSiteBrowser.Dispose();
        _siteConnectTimer = null;
      }
      catch (Exception ex)
      {
        Logging.LogException(ex, "Error disposing Create Item dialog.");
      }
    }

    // Stops any retrievers and releases any connected data.
    private void disposeListRetrievers()
    {
      try
      {
        foreach (SPListsRetriever SPRetriever in _listRetrievers.Values)
        {
          // Passing false avoids removing entries from _listRetrievers while its Values are being
          // enumerated; the finally block clears the cache in one step instead, even if a Dispose
          // throws.
          disposeListRetriever(SPRetriever, false);
        }
      }
      finally
      {
        _listRetrievers.Clear();
      }
    }

    private void disposeListRetriever(SPListsRetriever aListRetriever, bool removeFromList)
    {
      if (aListRetriever != null)
      {
        // Removal uses the Key assigned in retrieveLists, the site URI string.
        if (removeFromList)
          if (_listRetrievers.ContainsKey(aListRetriever.Key))
            _listRetrievers.Remove(aListRetriever.Key);

        aListRetriever.Dispose();
        aListRetriever = null;
      }
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Panel panel1;
    private System.Windows.Forms.Label lblStageLongTitle;
    private System.Windows.Forms.Label lblListPrompt;
    private System.Windows.Forms.Label lblSitePrompt;
    /// <summary>
    /// Sorting is Ascending on item text, so with two columns items order by type display, and with
    /// one column by list name.
    /// </summary>
    private System.Windows.Forms.ListView lstListItems;
    private System.Windows.Forms.ColumnHeader columnHeader1;
    private System.Windows.Forms.Button btnOK;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.ColumnHeader columnHeader2;
    /// <summary>
    /// IncludeSubsites and MultiSelect are off, and SiteSelected drives list retrieval through
    /// spSiteBrowser1_SiteSelected.
    /// </summary>
    private MMSharePointConnector.UI_Components.SPSiteBrowser spSiteBrowser;
    private System.Windows.Forms.SplitContainer splitContainer1;
    private System.Windows.Forms.TextBox txtNewSCUrl;
    private System.Windows.Forms.Button btnAddNewSC;
    private System.Windows.Forms.Label lblEnterAddress;
    private System.Windows.Forms.Panel pnlHeaderSendTopic;
    private System.Windows.Forms.Label lblScopeHeader;
    private System.Windows.Forms.RadioButton rbtnSelectedTopicsAndSubTopics;
    /// <summary>
    /// Checked by default in the designer, which makes IncludeSubTopics false until the user picks
    /// the other option.
    /// </summary>
    private System.Windows.Forms.RadioButton rbtnSelectedTopicsOnly;
    private System.Windows.Forms.Panel panel4;

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      ComponentResourceManager resources = new ComponentResourceManager(typeof(frmCreateItem));
      this.panel1 = new System.Windows.Forms.Panel();
      this.lblStageLongTitle = new System.Windows.Forms.Label();
      this.lblListPrompt = new System.Windows.Forms.Label();
      this.lblSitePrompt = new System.Windows.Forms.Label();
      this.lstListItems = new System.Windows.Forms.ListView();
      this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
      this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
      this.btnOK = new System.Windows.Forms.Button();
      this.btnCancel = new System.Windows.Forms.Button();
      this.splitContainer1 = new System.Windows.Forms.SplitContainer();
      this.spSiteBrowser = new MMSharePointConnector.UI_Components.SPSiteBrowser();
      this.txtNewSCUrl = new System.Windows.Forms.TextBox();
      this.btnAddNewSC = new System.Windows.Forms.Button();
      this.lblEnterAddress = new System.Windows.Forms.Label();
      this.pnlHeaderSendTopic = new System.Windows.Forms.Panel();
      this.lblScopeHeader = new System.Windows.Forms.Label();
      this.panel4 = new System.Windows.Forms.Panel();
      this.rbtnSelectedTopicsAndSubTopics = new System.Windows.Forms.RadioButton();
      this.rbtnSelectedTopicsOnly = new System.Windows.Forms.RadioButton();
      ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
      this.splitContainer1.Panel1.SuspendLayout();
      this.splitContainer1.Panel2.SuspendLayout();
      this.splitContainer1.SuspendLayout();
      this.pnlHeaderSendTopic.SuspendLayout();
      this.SuspendLayout();
      // 
      // panel1
      // 
      this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.panel1.BackColor = System.Drawing.SystemColors.ActiveCaption;
      this.panel1.Location = new System.Drawing.Point(22, 33);
      this.panel1.Name = "panel1";
      this.panel1.Size = new System.Drawing.Size(426, 3);
      this.panel1.TabIndex = 10;
      // 
      // lblStageLongTitle
      // 
      this.lblStageLongTitle.AutoSize = true;
      this.lblStageLongTitle.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblStageLongTitle.Location = new System.Drawing.Point(20, 9);
      this.lblStageLongTitle.Name = "lblStageLongTitle";
      this.lblStageLongTitle.Size = new System.Drawing.Size(112, 18);
      this.lblStageLongTitle.TabIndex = 9;
      this.lblStageLongTitle.Text = "<Dialog Title>[]";
      // 
      // lblListPrompt
      // 
      this.lblListPrompt.AutoSize = true;
      this.lblListPrompt.Dock = System.Windows.Forms.DockStyle.Top;
      this.lblListPrompt.Location = new System.Drawing.Point(0, 0);
      this.lblListPrompt.Name = "lblListPrompt";
      this.lblListPrompt.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
      this.lblListPrompt.Size = new System.Drawing.Size(132, 17);
      this.lblListPrompt.TabIndex = 0;
      this.lblListPrompt.Text = "Choose a SharePoint List[]";
      // 
      // lblSitePrompt
      // 
      this.lblSitePrompt.AutoSize = true;
      this.lblSitePrompt.Dock = System.Windows.Forms.DockStyle.Top;
      this.lblSitePrompt.Location = new System.Drawing.Point(0, 0);
      this.lblSitePrompt.Name = "lblSitePrompt";
      this.lblSitePrompt.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
      this.lblSitePrompt.Size = new System.Drawing.Size(82, 17);
      this.lblSitePrompt.TabIndex = 0;
      this.lblSitePrompt.Text = "Choose a Site []";
      // 
      // lstListItems
      // 
      this.lstListItems.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
      this.lstListItems.Dock = System.Windows.Forms.DockStyle.Fill;
      this.lstListItems.FullRowSelect = true;
      this.lstListItems.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
      this.lstListItems.HideSelection = false;
      this.lstListItems.Location = new System.Drawing.Point(0, 17);
      this.lstListItems.MultiSelect = false;
      this.lstListItems.Name = "lstListItems";
      this.lstListItems.Size = new System.Drawing.Size(281, 225);
      this.lstListItems.Sorting = System.Windows.Forms.SortOrder.Ascending;
      this.lstListItems.TabIndex = 1;
      this.lstListItems.UseCompatibleStateImageBehavior = false;
      this.lstListItems.View = System.Windows.Forms.View.Details;
      this.lstListItems.SelectedIndexChanged += new System.EventHandler(this.lstListItems_SelectedIndexChanged);
      // 
      // columnHeader1
      // 
      this.columnHeader1.Text = "List Type []";
      this.columnHeader1.Width = 97;
      // 
      // columnHeader2
      // 
      this.columnHeader2.Text = "Name []";
      this.columnHeader2.Width = 600;
      // 
      // btnOK
      // 
      this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.btnOK.Location = new System.Drawing.Point(310, 377);
      this.btnOK.Name = "btnOK";
      this.btnOK.Size = new System.Drawing.Size(75, 23);
      this.btnOK.TabIndex = 11;
      this.btnOK.Text = "OK[]";
      this.btnOK.UseVisualStyleBackColor = true;
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
      // 
      // btnCancel
      // 
      this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.btnCancel.Location = new System.Drawing.Point(392, 377);
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.Size = new System.Drawing.Size(75, 23);
      this.btnCancel.TabIndex = 12;
      this.btnCancel.Text = "Cancel[]";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
      // 
      // splitContainer1
      // 
      this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.splitContainer1.Location = new System.Drawing.Point(12, 126);
      this.splitContainer1.Name = "splitContainer1";
      // 
      // splitContainer1.Panel1
      // 
      this.splitContainer1.Panel1.Controls.Add(this.spSiteBrowser);
      this.splitContainer1.Panel1.Controls.Add(this.lblSitePrompt);
      // 
      // splitContainer1.Panel2
      // 
      this.splitContainer1.Panel2.Controls.Add(this.lstListItems);
      this.splitContainer1.Panel2.Controls.Add(this.lblListPrompt);
      this.splitContainer1.Size = new System.Drawing.Size(454, 242);
      this.splitContainer1.SplitterDistance = 169;
      this.splitContainer1.TabIndex = 10;
      // 
      // spSiteBrowser
      // 
      this.spSiteBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
      this.spSiteBrowser.IncludeSubsites = false;
      this.spSiteBrowser.Location = new System.Drawing.Point(0, 17);
      this.spSiteBrowser.MultiSelect = false;
      this.spSiteBrowser.Name = "spSiteBrowser";
      this.spSiteBrowser.Size = new System.Drawing.Size(169, 225);
      this.spSiteBrowser.TabIndex = 1;
      this.spSiteBrowser.SiteSelected += new MMSharePointConnector.UI_Components.SPSiteBrowser.SiteSelectedHandler(this.spSiteBrowser1_SiteSelected);
      this.spSiteBrowser.Load += new System.EventHandler(this.spSiteBrowser1_Load);
      // 
      // txtNewSCUrl
      // 
      this.txtNewSCUrl.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.txtNewSCUrl.Location = new System.Drawing.Point(13, 98);
      this.txtNewSCUrl.Name = "txtNewSCUrl";
      this.txtNewSCUrl.Size = new System.Drawing.Size(354, 20);
      this.txtNewSCUrl.TabIndex = 1;
      this.txtNewSCUrl.TextChanged += new System.EventHandler(this.txtNewSCUrl_TextChanged);
      // 
      // btnAddNewSC
      // 
      this.btnAddNewSC.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
      this.btnAddNewSC.Enabled = false;
      this.btnAddNewSC.Location = new System.Drawing.Point(373, 97);
      this.btnAddNewSC.Name = "btnAddNewSC";
      this.btnAddNewSC.Size = new System.Drawing.Size(79, 22);
      this.btnAddNewSC.TabIndex = 2;
      this.btnAddNewSC.Text = "Add[]";
      this.btnAddNewSC.UseVisualStyleBackColor = true;
      this.btnAddNewSC.Click += new System.EventHandler(this.btnAddNewSC_Click);
      // 
      // lblEnterAddress
      // 
      this.lblEnterAddress.AutoSize = true;
      this.lblEnterAddress.Location = new System.Drawing.Point(11, 82);
      this.lblEnterAddress.Name = "lblEnterAddress";
      this.lblEnterAddress.Size = new System.Drawing.Size(190, 13);
      this.lblEnterAddress.TabIndex = 0;
      this.lblEnterAddress.Text = "Enter a new SharePoint Site Address:[]";
      // 
      // pnlHeaderSendTopic
      // 
      this.pnlHeaderSendTopic.Controls.Add(this.lblScopeHeader);
      this.pnlHeaderSendTopic.Controls.Add(this.panel4);
      this.pnlHeaderSendTopic.Controls.Add(this.rbtnSelectedTopicsAndSubTopics);
      this.pnlHeaderSendTopic.Controls.Add(this.rbtnSelectedTopicsOnly);
      this.pnlHeaderSendTopic.Dock = System.Windows.Forms.DockStyle.Top;
      this.pnlHeaderSendTopic.Location = new System.Drawing.Point(0, 0);
      this.pnlHeaderSendTopic.Name = "pnlHeaderSendTopic";
      this.pnlHeaderSendTopic.Size = new System.Drawing.Size(479, 74);
      this.pnlHeaderSendTopic.TabIndex = 16;
      // 
      // lblScopeHeader
      // 
      this.lblScopeHeader.AutoSize = true;
      this.lblScopeHeader.Location = new System.Drawing.Point(11, 13);
      this.lblScopeHeader.Name = "lblScopeHeader";
      this.lblScopeHeader.Size = new System.Drawing.Size(117, 13);
      this.lblScopeHeader.TabIndex = 16;
      this.lblScopeHeader.Text = "Specify topics to send[]";
      // 
      // panel4
      // 
      this.panel4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.panel4.BackColor = System.Drawing.SystemColors.ControlLight;
      this.panel4.Location = new System.Drawing.Point(127, 21);
      this.panel4.Name = "panel4";
      this.panel4.Size = new System.Drawing.Size(315, 1);
      this.panel4.TabIndex = 23;
      // 
      // rbtnSelectedTopicsAndSubTopics
      // 
      this.rbtnSelectedTopicsAndSubTopics.AutoSize = true;
      this.rbtnSelectedTopicsAndSubTopics.Location = new System.Drawing.Point(23, 52);
      this.rbtnSelectedTopicsAndSubTopics.Name = "rbtnSelectedTopicsAndSubTopics";
      this.rbtnSelectedTopicsAndSubTopics.Size = new System.Drawing.Size(196, 17);
      this.rbtnSelectedTopicsAndSubTopics.TabIndex = 1;
      this.rbtnSelectedTopicsAndSubTopics.TabStop = true;
      this.rbtnSelectedTopicsAndSubTopics.Text = "Selected topics and their subtopics[]";
      this.rbtnSelectedTopicsAndSubTopics.UseVisualStyleBackColor = true;
      // 
      // rbtnSelectedTopicsOnly
      // 
      this.rbtnSelectedTopicsOnly.AutoSize = true;
      this.rbtnSelectedTopicsOnly.Checked = true;
      this.rbtnSelectedTopicsOnly.Location = new System.Drawing.Point(23, 32);
      this.rbtnSelectedTopicsOnly.Name = "rbtnSelectedTopicsOnly";
      this.rbtnSelectedTopicsOnly.Size = new System.Drawing.Size(104, 17);
      this.rbtnSelectedTopicsOnly.TabIndex = 0;
      this.rbtnSelectedTopicsOnly.TabStop = true;
      this.rbtnSelectedTopicsOnly.Text = "Selected topics[]";
      this.rbtnSelectedTopicsOnly.UseVisualStyleBackColor = true;
      // 
      // frmCreateItem
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(479, 408);
      this.Controls.Add(this.pnlHeaderSendTopic);
      this.Controls.Add(this.txtNewSCUrl);
      this.Controls.Add(this.btnAddNewSC);
      this.Controls.Add(this.lblEnterAddress);
      this.Controls.Add(this.splitContainer1);
      this.Controls.Add(this.btnOK);
      this.Controls.Add(this.btnCancel);
      this.Controls.Add(this.panel1);
      this.Controls.Add(this.lblStageLongTitle);
      this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "frmCreateItem";
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "frmCreateItem[]";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmCreateItem_FormClosing);
      this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmCreateItem_FormClosed);
      this.Load += new System.EventHandler(this.frmCreateItem_Load);
      this.splitContainer1.Panel1.ResumeLayout(false);
      this.splitContainer1.Panel1.PerformLayout();
      this.splitContainer1.Panel2.ResumeLayout(false);
      this.splitContainer1.Panel2.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
      this.splitContainer1.ResumeLayout(false);
      this.pnlHeaderSendTopic.ResumeLayout(false);
      this.pnlHeaderSendTopic.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    #endregion

  }
}
