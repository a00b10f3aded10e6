using System.Drawing;
using System.Windows.Forms;
using Elnerex.UI.Properties;

namespace Elnerex.UI.Controls
{
	/// <summary>
	/// A Windows Forms message box shaped like the standard one, with localized button labels. It
	/// returns the result of the button pressed; Escape or the close box give the cancel choice
	/// (Cancel, or OK when it is the only button), which YesNo and AbortRetryIgnore do not have.
	/// </summary>
	public static class MessageBox
	{
		public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
		{
			return Show(null, text, caption, buttons, icon);
		}

		public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
		{
			using (var form = new MessageBoxForm(text, caption, buttons, icon))
			{
				return form.ShowDialog(owner);
			}
		}

		private class MessageBoxForm : Form
		{
			public MessageBoxForm(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
			{
				Text = caption ?? string.Empty;
				FormBorderStyle = FormBorderStyle.FixedDialog;
				MinimizeBox = false;
				MaximizeBox = false;
				ShowInTaskbar = false;
				StartPosition = FormStartPosition.CenterParent;
				AutoSize = true;
				AutoSizeMode = AutoSizeMode.GrowAndShrink;
				Padding = new Padding(10);

				var layout = new TableLayoutPanel { AutoSize = true, ColumnCount = 2, RowCount = 2 };
				Icon systemIcon = GetIcon(icon);
				if (systemIcon != null)
				{
					layout.Controls.Add(new PictureBox { Image = systemIcon.ToBitmap(), SizeMode = PictureBoxSizeMode.AutoSize, Margin = new Padding(0, 0, 10, 0) }, 0, 0);
				}
				layout.Controls.Add(new Label { Text = text ?? string.Empty, AutoSize = true, MaximumSize = new Size(450, 0), Margin = new Padding(0, 0, 0, 15) }, 1, 0);

				var buttonPanel = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Fill };
				DialogResult[] results = GetResults(buttons);
				// Added from the right, so the last result stands rightmost.
				for (int i = results.Length - 1; i >= 0; i--)
				{
					var button = new Button { Text = GetLabel(results[i]), DialogResult = results[i], AutoSize = true, MinimumSize = new Size(75, 23) };
					buttonPanel.Controls.Add(button);
					if (i == 0)
					{
						AcceptButton = button;
					}
					if (results[i] == DialogResult.Cancel || results.Length == 1)
					{
						CancelButton = button;
					}
				}
				// Without a cancel choice the close box is hidden, as in the standard message box.
				ControlBox = CancelButton != null;
				layout.Controls.Add(buttonPanel, 0, 1);
				layout.SetColumnSpan(buttonPanel, 2);
				Controls.Add(layout);
			}

			private static DialogResult[] GetResults(MessageBoxButtons buttons)
			{
				switch (buttons)
				{
					case MessageBoxButtons.OKCancel: return new[] { DialogResult.OK, DialogResult.Cancel };
					case MessageBoxButtons.AbortRetryIgnore: return new[] { DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore };
					case MessageBoxButtons.YesNoCancel: return new[] { DialogResult.Yes, DialogResult.No, DialogResult.Cancel };
					case MessageBoxButtons.YesNo: return new[] { DialogResult.Yes, DialogResult.No };
					case MessageBoxButtons.RetryCancel: return new[] { DialogResult.Retry, DialogResult.Cancel };
					default: return new[] { DialogResult.OK };
				}
			}

			private static string GetLabel(DialogResult result)
			{
				switch (result)
				{
					case DialogResult.Cancel: return Resources.Button_Cancel;
					case DialogResult.Abort: return Resources.Button_Abort;
					case DialogResult.Retry: return Resources.Button_Retry;
					case DialogResult.Ignore: return Resources.Button_Ignore;
					case DialogResult.Yes: return Resources.Button_Yes;
					case DialogResult.No: return Resources.Button_No;
					default: return Resources.Button_OK;
				}
			}

			private static Icon GetIcon(MessageBoxIcon icon)
			{
				// Several names share one value: Hand = Stop = Error, Exclamation = Warning,
				// Asterisk = Information.
				switch (icon)
				{
					case MessageBoxIcon.Error: return SystemIcons.Error;
					case MessageBoxIcon.Question: return SystemIcons.Question;
					case MessageBoxIcon.Warning: return SystemIcons.Warning;
					case MessageBoxIcon.Information: return SystemIcons.Information;
					default: return null;
				}
			}
		}
	}
}
