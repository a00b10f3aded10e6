#region Namespaces
using System;
using System.Drawing;
using System.Windows.Forms;
#endregion

namespace Elnerex.MmOpml
{
    /// <summary>
    /// A small window that tells the user an import or export is under way.
    /// </summary>
    public class ProgressIndicator : Form
    {
        /// <summary>
        /// Creates the window with the caption of the work under way; Text holds the window title.
        /// </summary>
        /// <param name="caption">What is under way, e.g. "Exporting Map to OPML..".</param>
        public ProgressIndicator(string caption)
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            MinimizeBox = false;
            MaximizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            ClientSize = new Size(320, 80);

            Label label = new Label { Text = caption, AutoSize = false, Location = new Point(12, 12), Size = new Size(296, 20) };
            ProgressBar bar = new ProgressBar { Style = ProgressBarStyle.Marquee, Location = new Point(12, 44), Size = new Size(296, 20) };
            Controls.Add(label);
            Controls.Add(bar);
        }
    }
}
