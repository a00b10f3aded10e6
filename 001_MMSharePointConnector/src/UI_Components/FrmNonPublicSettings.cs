/*
 * Shows and edits diagnostic settings for the add-in. On Load, loadSettings fills each checkbox
 * from Properties.Settings.Default and the text box from the logging path that MMUtils.GetPath
 * returns. OK copies the controls back and saves them; the OK button's DialogResult then closes
 * the form. The two delete buttons each ask for a Yes before clearing grouping files or cached
 * file type images.
 */
using System;
using System.Windows.Forms;

namespace MMSharePointConnector.UI_Components
{
    public partial class frmNonPublicSettings : Form
    {
        public frmNonPublicSettings()
        {
            InitializeComponent();
        }

        private void frmNonPublicSettings_Load(object sender, EventArgs e)
        {
            loadSettings();
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            saveSettings();
        }

        /// <summary>
        /// Populate Controls with the values saved in the settings
        /// </summary>
        private void loadSettings()
        {
            chkCreateNestedLog.Checked = Properties.Settings.Default.LogActivityToStandardLog;
            chkShowSyncActivityPane.Checked = Properties.Settings.Default.ShowSyncActivityWindow;
            chkCreateXMLFile.Checked = Properties.Settings.Default.LogActivityToXmlFile;
            chkSaveAtEveryWrite.Checked = Properties.Settings.Default.SaveXmlFileOnEveryUpdate;
            chkShowUpdateOnBrowserClose.Checked = Properties.Settings.Default.ShowUpdateOnBrowserClose;
            chkShowStandardDocumentLibraries.Checked = Properties.Settings.Default.ShowStandardDocumentLibraries;
            txtLogFile.Text = MMUtils.GetPath(MMUtils.SPAIDirectory.Logging, false);
        }

        private void saveSettings()
        {
            // Both sides are trimmed and compared upper-cased, so " C:\Logs" against "c:\logs"
            // counts as unchanged and LogFileDirectory is left as it was.
            string originalDir = MMUtils.GetPath(MMUtils.SPAIDirectory.Logging, false).Trim();
            string newDir = txtLogFile.Text.Trim();
            if (originalDir.ToUpper() != newDir.ToUpper())
            {  // if changed
                Properties.Settings.Default.LogFileDirectory = newDir;
            }
            Properties.Settings.Default.ShowSyncActivityWindow = chkShowSyncActivityPane.Checked;
            Properties.Settings.Default.LogActivityToXmlFile = chkCreateXMLFile.Checked;
            Properties.Settings.Default.SaveXmlFileOnEveryUpdate = chkSaveAtEveryWrite.Checked;
            Properties.Settings.Default.ShowUpdateOnBrowserClose = chkShowUpdateOnBrowserClose.Checked;
            Properties.Settings.Default.LogActivityToStandardLog = chkCreateNestedLog.Checked;
            Properties.Settings.Default.ShowStandardDocumentLibraries = chkShowStandardDocumentLibraries.Checked;
            // Without Save the assigned values would last only while the process runs and would
            // not be persisted.
            Properties.Settings.Default.Save();
        }

        private void button1_Click(object sender, EventArgs e)
        {
            // Both existence checks are off, so the user can type a file name that does not exist.
            // Only the folder part of that name is kept.
            openFileDialog1.CheckPathExists = false;
            openFileDialog1.CheckFileExists = false;
            openFileDialog1.InitialDirectory = txtLogFile.Text;
            openFileDialog1.Multiselect = false;
            var result = openFileDialog1.ShowDialog(this);
            if (result == DialogResult.OK)
            {
                // The box receives the folder that contains the chosen file.
                txtLogFile.Text = System.IO.Path.GetDirectoryName(openFileDialog1.FileName);
            }
        }

        private void btnDeleteUserGroupingFiles_Click(object sender, EventArgs e)
        {
            // The files are deleted only on a Yes answer; any other result leaves them in place.
            if (UIMessaging.AskYesNo("Delete all the user Grouping files?") == System.Windows.Forms.DialogResult.Yes)
            {
                MMUtils.DeleteGroupingFiles();
            }
        }

        private void btnDelExtensionImages_Click(object sender, EventArgs e)
        {
            if (UIMessaging.AskYesNo("Delete all cached file type images?") == System.Windows.Forms.DialogResult.Yes)
            {
                MMUtils.DeleteFileTypeImagesDir();
            }
        }
    }
}
