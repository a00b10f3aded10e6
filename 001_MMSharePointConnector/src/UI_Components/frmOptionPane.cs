using System;
using System.Drawing;
using System.Windows.Forms;
using MMSharePointConnector.Properties;
using MMSharePointConnector.SiteConnections;

namespace MMSharePointConnector.UI_Components
{
    /// <summary>
    /// The add-in's page in the host's options: the SharePoint site connections (add, edit, remove) with
    /// import and share. The host shows it through the add-in's OptionPane; InitializeOptions fills it from
    /// the application's connections and SubmitOptions writes them to the site connections file.
    /// </summary>
    public class frmOptionPane : UserControl
    {
        private GroupBox grpSharePointSites;
        private SimpleSiteConnectionManager siteConnectionManager;
        private Button btnImportSites;
        private Button btnShareSites;

        public frmOptionPane()
        {
            InitializeComponent();
        }

        public SimpleSiteConnectionManager SiteConnectionManager
        {
            get { return siteConnectionManager; }
        }

        private void InitializeComponent()
        {
            grpSharePointSites = new GroupBox();
            siteConnectionManager = new SimpleSiteConnectionManager();
            btnImportSites = new Button();
            btnShareSites = new Button();
            grpSharePointSites.SuspendLayout();
            SuspendLayout();

            grpSharePointSites.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            grpSharePointSites.Location = new Point(6, 6);
            grpSharePointSites.Size = new Size(490, 200);
            grpSharePointSites.Name = "grpSharePointSites";
            grpSharePointSites.Text = Resources.OptionPane_SharePointSites;
            grpSharePointSites.Controls.Add(siteConnectionManager);

            siteConnectionManager.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            siteConnectionManager.Location = new Point(8, 20);
            siteConnectionManager.Size = new Size(475, 170);
            siteConnectionManager.Name = "siteConnectionManager";

            btnImportSites.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            btnImportSites.Location = new Point(6, 214);
            btnImportSites.Size = new Size(142, 26);
            btnImportSites.Name = "btnImportSites";
            btnImportSites.Text = Resources.OptionPane_ImportSites;
            btnImportSites.Click += btnImportSites_Click;

            btnShareSites.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            btnShareSites.Location = new Point(154, 214);
            btnShareSites.Size = new Size(142, 26);
            btnShareSites.Name = "btnShareSites";
            btnShareSites.Text = Resources.OptionPane_ShareSites;
            btnShareSites.Click += btnShareSites_Click;

            Controls.Add(grpSharePointSites);
            Controls.Add(btnImportSites);
            Controls.Add(btnShareSites);
            Name = "frmOptionPane";
            Size = new Size(502, 248);
            Text = Resources.OptionPane_TabTitle;
            grpSharePointSites.ResumeLayout(false);
            ResumeLayout(false);
        }

        /// <summary>Shows the application's site connections.</summary>
        public void InitializeOptions()
        {
            try
            {
                siteConnectionManager.SiteConnections = AppSiteConnections.Connections;
                siteConnectionManager.InitializeUI();
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_InitializingOptions);
            }
        }

        /// <summary>Writes the site connections, as the pane changed them, to their file.</summary>
        public void SubmitOptions()
        {
            try
            {
                AppSiteConnections.Store();
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_SubmitOptions);
            }
        }

        private void btnImportSites_Click(object sender, EventArgs e)
        {
            siteConnectionManager.Import();
        }

        private void btnShareSites_Click(object sender, EventArgs e)
        {
            siteConnectionManager.Share();
        }
    }
}
