/*
 * Shows modal dialogs through the aliased message box, with one helper each for questions,
 * information, errors and exceptions. Each helper fixes its own buttons and icon. QuestionBox and
 * InformationBox return the dialog result for the caller to act on, while ErrorBox and
 * ExceptionBox discard it.
 */
using System.Windows.Forms;
using Elnerex.MmExcel.Properties;
using MessageBox = Elnerex.UI.Controls.MessageBox;

namespace Elnerex.MmExcel.UI
{
    /// <summary>
    /// MessageBox is aliased to Elnerex.UI.Controls.MessageBox, not the Windows Forms one. A null
    /// title always falls back to the spreadsheet display name.
    /// </summary>
    internal static class Notifications
    {
        /// <summary>
        /// Offers Yes and No buttons, so the caller branches on the returned result; a null
        /// parentWindow is passed through unchanged as the owner.
        /// </summary>
        public static DialogResult QuestionBox(string message, string title = null, IWin32Window parentWindow = null)
        {
            return MessageBox.Show(
                    parentWindow,
                    message,
                    title ?? Resources.ExcelDisplayName,
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question);
        }

        /// <summary>
        /// Offers OK and Cancel rather than OK alone, so a caller can read Cancel from the result
        /// as backing out.
        /// </summary>
        public static DialogResult InformationBox(
                string message,
                string title = null,
                IWin32Window parentWindow = null)
        {
            return MessageBox.Show(
                    parentWindow,
                    message,
                    title ?? Resources.ExcelDisplayName,
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Asterisk);
        }

        public static void ErrorBox(string message, string title = null, IWin32Window parentWindow = null)
        {
            MessageBox.Show(
                    parentWindow,
                    message,
                    title ?? Resources.ExcelDisplayName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
        }

        /// <summary>
        /// Shows only the exception's Message, not its type or stack trace, and never sets an owner
        /// window; a null se throws NullReferenceException before any dialog opens.
        /// </summary>
        public static void ExceptionBox(System.Exception se, string title = null)
        {
            MessageBox.Show(
                    null,
                    se.Message,
                    title ?? Resources.ExcelDisplayName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
        }
    }
}
