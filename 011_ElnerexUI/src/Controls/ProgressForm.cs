using System;
using System.Drawing;
using System.Windows.Forms;

namespace Elnerex.UI.Controls
{
	/// <summary>
	/// A modal "please wait" form with a message and a running progress bar. It stays invisible for
	/// the first <c>showDelay</c> milliseconds, so a short wait shows nothing; the caller closes it
	/// when the work ends.
	/// </summary>
	public class ProgressForm : Form
	{
		private readonly Timer m_showTimer;

		public ProgressForm(string text, int showDelay)
		{
			FormBorderStyle = FormBorderStyle.FixedDialog;
			ControlBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size(320, 80);

			Controls.Add(new ProgressBar { Style = ProgressBarStyle.Marquee, Bounds = new Rectangle(15, 45, 290, 18) });
			Controls.Add(new Label { Text = text, AutoEllipsis = true, Bounds = new Rectangle(15, 15, 290, 20) });

			if (showDelay > 0)
			{
				Opacity = 0;
				m_showTimer = new Timer { Interval = showDelay };
				m_showTimer.Tick += (sender, e) =>
				{
					m_showTimer.Stop();
					Opacity = 1;
				};
			}
		}

		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			m_showTimer?.Start();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				m_showTimer?.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}
