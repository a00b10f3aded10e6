namespace MMSharePointConnector.UI_Components
{
  using System;
  using System.Threading;
  using System.Windows.Forms;
  using MMSharePointConnector.SiteConnections;
  using O365Comm.Connectors;

  /// <summary>
  /// Lists the sites of the site connections it is handed, one row each, and raises SiteSelected
  /// with the site the user picks. With IncludeSubsites, picking a site also lists its subsites
  /// beneath it.
  /// </summary>
  public class SPSiteBrowser : UserControl
  {
    public delegate void SiteSelectedHandler(object Sender, Site selectedSite);

    public event SiteSelectedHandler SiteSelected;

    public SPSiteBrowser()
    {
      InitializeComponent();
    }

    public bool IncludeSubsites { get; set; }

    public bool MultiSelect
    {
      get { return lstSites.MultiSelect; }
      set { lstSites.MultiSelect = value; }
    }

    /// <summary>
    /// The site of the first selected row, or null when no row is selected.
    /// </summary>
    public Site SelectedSite
    {
      get
      {
        if (lstSites.SelectedItems.Count == 0)
          return null;

        return getSite(lstSites.SelectedItems[0]);
      }
    }

    /// <summary>
    /// Replaces the rows with one for each connection; null shows none.
    /// </summary>
    public void LoadSiteConnections(SPSiteConnections siteConnections)
    {
      lstSites.Items.Clear();
      if (siteConnections == null)
        return;

      foreach (SPSiteConnection siteConnection in siteConnections.Items)
        AddSiteConnection(siteConnection);
    }

    public void AddSiteConnection(SPSiteConnection siteConnection)
    {
      string text = Utils.IsBlank(siteConnection.DisplayName) ? siteConnection.SiteUrl : siteConnection.DisplayName;
      ListViewItem item = lstSites.Items.Add(text);
      item.Tag = siteConnection;
      item.ToolTipText = siteConnection.SiteUrl;
      item.EnsureVisible();
    }

    // A connection's site is made (from the cache) when first needed; subsite rows hold their site.
    private Site getSite(ListViewItem item)
    {
      SPSiteConnection siteConnection = item.Tag as SPSiteConnection;
      if (siteConnection != null)
        return siteConnection.GetSite();

      return item.Tag as Site;
    }

    private void lstSites_SelectedIndexChanged(object sender, EventArgs e)
    {
      // Changing the selection first clears it, which raises nothing.
      Site site = SelectedSite;
      if (site == null)
        return;

      SiteSelected?.Invoke(this, site);

      if (IncludeSubsites)
        addSubsites(lstSites.SelectedItems[0], site);
    }

    // Subsites are read once per row and inserted, indented, right after it.
    private async void addSubsites(ListViewItem parentItem, Site site)
    {
      if (parentItem.Name == c_subsitesRead)
        return;

      parentItem.Name = c_subsitesRead;
      try
      {
        if (!await site.GetSubSitesAsync(CancellationToken.None))
        {
          parentItem.Name = string.Empty;
          Logging.LogException(site.LastException, "Error reading subsites of " + site.DisplayName);
          return;
        }

        if (IsDisposed || parentItem.ListView == null)
          return;

        int index = parentItem.Index;
        foreach (Site subsite in site.SubSites)
        {
          ListViewItem item = new ListViewItem(subsite.DisplayName);
          item.Tag = subsite;
          item.ToolTipText = subsite.Uri.AbsoluteUri;
          item.IndentCount = parentItem.IndentCount + 1;
          lstSites.Items.Insert(++index, item);
        }
      }
      catch (Exception ex)
      {
        parentItem.Name = string.Empty;
        Logging.LogException(ex, "Error reading subsites of " + site.DisplayName);
      }
    }

    private void lstSites_Resize(object sender, EventArgs e)
    {
      // The only column fills the width.
      columnHeader1.Width = lstSites.ClientSize.Width;
    }

    private const string c_subsitesRead = "subsitesRead";

    private ListView lstSites;
    private ColumnHeader columnHeader1;

    private void InitializeComponent()
    {
      this.lstSites = new System.Windows.Forms.ListView();
      this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
      this.SuspendLayout();
      // 
      // lstSites
      // 
      this.lstSites.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1});
      this.lstSites.Dock = System.Windows.Forms.DockStyle.Fill;
      this.lstSites.FullRowSelect = true;
      this.lstSites.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
      this.lstSites.HideSelection = false;
      this.lstSites.Name = "lstSites";
      this.lstSites.ShowItemToolTips = true;
      this.lstSites.TabIndex = 0;
      this.lstSites.UseCompatibleStateImageBehavior = false;
      this.lstSites.View = System.Windows.Forms.View.Details;
      this.lstSites.SelectedIndexChanged += new System.EventHandler(this.lstSites_SelectedIndexChanged);
      this.lstSites.Resize += new System.EventHandler(this.lstSites_Resize);
      // 
      // SPSiteBrowser
      // 
      this.Controls.Add(this.lstSites);
      this.Name = "SPSiteBrowser";
      this.ResumeLayout(false);
    }
  }
}
