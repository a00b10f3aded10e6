using System.Windows.Forms;

namespace Elnerex.MmWordAddIn
{
    internal static class Utils
    {
        /// <summary>
        /// Shows an error to the user.
        /// </summary>
        internal static void HandleError(string message, string title)
        {
            MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}
