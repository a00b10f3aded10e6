#region Namespaces
using System;
using System.Xml.Xsl;
using Microsoft.Win32;
using Elnerex.MindManager.Interop;
using System.Windows.Forms;
using Application = Elnerex.MindManager.Interop.Application;
using FileDialog = Elnerex.MindManager.Interop.FileDialog;
#endregion

namespace Elnerex.MmOpml
{
	/// <summary>
	/// Represents the command for importing a file.
	/// </summary>
	public partial class OpmlImportCommand : IDisposable
    {
        private const string feedBackLabelName = "OPML (Outline Processor Markup language)";
        private string _smallImageFilename = null;
        private string _largeImageFilename = null;
        private string _fileExtension = null;
		private string _internalName = null;
		private Application _application;
		private OpmlAddIn _addIn;
		Command _command = null;

		/// <summary>
		/// Invoked to determine the state of the Import command.
		/// </summary>
        /// <param name="isEnabled">True if enabled</param>
        /// <param name="isChecked">True if checked</param>
		private void OnUpdateState(ref bool isEnabled, ref bool isChecked)
		{
			isChecked = false;
			// Import is available whenever the product has not expired, even with no document
			// open.
			isEnabled = !(_application.GetProductExpired());
		}

		/// <summary>
		/// Invoked when the user clicks the Import command.
		/// </summary>
		private void OnClick()
        {
            FileDialog fileDialog = _application.GetFileDialog(MmFileDialogType.mmFileDialogOpen);
            // Clear all filters other than requested
            for (int i = 1; i <= fileDialog.Filters.Count; ++i)
            {
                if (!fileDialog.Filters[i].Extensions.Contains(_fileExtension))
                {
                    fileDialog.Filters.Delete(i);
                    i--;
                }
            }
            fileDialog.Title = MmOpml.ImportDialogTitle;

            // A zero return means cancelled; no feedback event is sent.
            if (fileDialog.Show() != 0)
            {
                IFeedbackManager feedbackManager = _application.FeedbackManager;
                bool importUnderway = false;

                try
                {
                    // Logging Feedback Manager Event Import  Selected
                    feedbackManager.SendCustomEvent(MmFeedbackCategories.MmFeedbackCategoryMapImports, feedbackManager[MmFeedbackActions.MmFeedbackActionMapImportSelected], feedBackLabelName, 0);
                    using (ProgressIndicator pi = new ProgressIndicator(MmOpml.ImportProgressCaption))
                    {
                        pi.Text = _application.Name;
                        pi.Show(new Win32Window(_application.hWnd));
                        AddInUtilities.CenterForm(_application, pi);
                        // Lets the progress window paint before the host import call blocks.
                        System.Windows.Forms.Application.DoEvents();
                        // The host performs the import using the file and filter chosen in the
                        // dialog.
                        fileDialog.Execute();

                        // We can not have an non-zero HResult error after fileDialog.Execute() because it's non blocking !!!	
                        importUnderway = true; // Somehow we need to make sure no non-zero HResult error occur after Import call

                        // Logging Feedback Manager Event Import Succeed
                        feedbackManager.SendCustomEvent(MmFeedbackCategories.MmFeedbackCategoryMapImports, feedbackManager[MmFeedbackActions.MmFeedbackActionMapImportSucceeded], feedBackLabelName, 0);

                        pi.Close();
                    }
                }
                catch (Exception ex)
                {
                    if (!importUnderway)
                    {
                        // Logging Feedback Manager Event Import  Failed
                        feedbackManager.SendCustomEvent(MmFeedbackCategories.MmFeedbackCategoryMapImports, feedbackManager[MmFeedbackActions.MmFeedbackActionMapImportFailed], feedBackLabelName, 0);
                    }
                    MessageBox.Show(MmOpml.ImportError + ex.Message, _application.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                finally
                {
                    ComUtilities.Release(feedbackManager);
                }
            }
		}
    }
}
