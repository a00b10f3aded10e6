using System.Threading.Tasks;
using System.Windows;
using Elnerex.UI.WPF.Controls;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using MessageBox = Elnerex.UI.WPF.Controls.MessageBox;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    // Provid utility shared by WPF Controls code
    internal static class JiraUIUtilities
    {
        #region Internal methods

        // Shows the error dialog
        internal static async Task ShowErrorMessageAsync(Window owner, string message, Exception e = null)
        {
            var jiraMessage = message;
            if (e != null)
            {
                // The exception text goes on its own line after the message, formatted by
                // ErrorFormat as "text(code): "; an exception carries no service code, so the code is empty.
                jiraMessage = string.Join("\n", jiraMessage,
                    string.Format(Resources.ErrorFormat, string.Empty, e.Message));
            }

            // Without an owner the box is shown unparented.
            if (owner != null)
            {
                await MessageBox.ShowMessageBoxAsync(owner,
                    jiraMessage, Resources.MessageBoxTitle, MessageBoxButton.OK);
            }
            else
            {
                await MessageBox.ShowMessageBoxAsync(
                    jiraMessage, Resources.MessageBoxTitle, MessageBoxButton.OK);
            }
        }

        // Prepare Jira field name to UI
        internal static string PrepareFieldNameForUi(string name, string fieldId)
        {
            // Only the issue key field gets a decorated name. Other fields are returned unchanged.
            if (fieldId == "issuekey")
            {
                name = string.Format(Resources.JiraIssueKeyNameFormat, name, fieldId);
            }

            return name;
        }

        #endregion
    }
}
