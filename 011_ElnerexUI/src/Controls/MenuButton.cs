/*
 * A button that opens a ContextMenuStrip on left mouse down, either at the cursor or through
 * ShowMenu, and can draw a small down arrow near its right edge. With AutoSize on and the arrow
 * shown, GetPreferredSize widens the base size by the arrow offset, caching that size until
 * AutoSize, text or font changes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Elnerex.UI.Controls
{
	/// <summary>
	/// Button extension to work with ContextMenu instead of default Click event processing
	/// </summary>
	public class MenuButton : System.Windows.Forms.Button
	{
		private const int c_arrowRightOffset = 14;
		private const int c_arrowWidth = 7;
		private const int c_arrowHeight = 4;

		[System.ComponentModel.DefaultValue(null)]
		public System.Windows.Forms.ContextMenuStrip Menu { get; set; }

		/// <summary>
		/// Show menu aligned to left mouse cursor
		/// </summary>
		[System.ComponentModel.DefaultValue(false)]
		public bool ShowMenuUnderCursor { get; set; }

		/// <summary>
		/// Draw down arrow
		/// </summary>
		[System.ComponentModel.DefaultValue(false)]
		public bool ShowMenuArrow { get; set; }


		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);

			if (ShowMenuArrow && Menu != null)
			{
				// A downward triangle 7 wide and 4 high whose left corner sits 14 pixels from the
				// right edge, grey when disabled. A 100 by 24 button gives points (86,11), (93,11)
				// and (89,15).
				int arrowX = ClientRectangle.Width - c_arrowRightOffset;
				int arrowY = ClientRectangle.Height / 2 - 1;
				Brush brush = Enabled ? SystemBrushes.ControlText : SystemBrushes.ControlDark;
				Point[] arrow = new Point[]
				{
					new Point(arrowX, arrowY),
					new Point(arrowX + c_arrowWidth, arrowY),
					new Point(arrowX + c_arrowWidth / 2, arrowY + c_arrowHeight),
				};
				e.Graphics.FillPolygon(brush, arrow);
			}
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);

			// Opens on mouse down rather than on click, only for the left button, after the base
			// handling.
			if (Menu != null && e.Button == MouseButtons.Left)
			{
				if (ShowMenuUnderCursor)
				{
					Menu.Show(this, e.Location);
				}
				else
				{
					this.ShowMenu(Menu);
				}
			}
		}

		/// <summary>
		/// Size.Empty marks the cache invalid; the three overrides below reset it.
		/// </summary>
		private Size m_cachedUnconstrainedSize = Size.Empty;

		protected override void OnAutoSizeChanged(EventArgs e)
		{
			base.OnAutoSizeChanged(e);
			ResetUnconstrainedSize();
		}

		protected override void OnTextChanged(EventArgs e)
		{
			base.OnTextChanged(e);
			ResetUnconstrainedSize();
		}

		protected override void OnFontChanged(EventArgs e)
		{
			base.OnFontChanged(e);
			ResetUnconstrainedSize();
		}

		public override Size GetPreferredSize(Size proposedSize)
		{
			Size preferredSize = base.GetPreferredSize(proposedSize);
			// Only ever grows the base result, never shrinks it.
			if (AutoSize && ShowMenuArrow && Menu != null)
			{
				Size unconstrainedSize = CalculateUnconstrainedSize();
				preferredSize.Width = Math.Max(unconstrainedSize.Width, preferredSize.Width);
				preferredSize.Height = Math.Max(unconstrainedSize.Height, preferredSize.Height);
			}
			return preferredSize;
		}

		private void ResetUnconstrainedSize()
		{
			m_cachedUnconstrainedSize = Size.Empty;
		}

		private Size CalculateUnconstrainedSize()
		{
			// Recomputed only when the cache is empty. AutoSizeMode is switched to GrowAndShrink
			// so the base measure reflects content rather than the current size, then restored.
			// Width gains the arrow offset and height is at least 9.
			if (AutoSize && m_cachedUnconstrainedSize == Size.Empty)
			{
				AutoSizeMode oldAutoSizeMode = AutoSizeMode;
				AutoSizeMode = AutoSizeMode.GrowAndShrink;
				Size unconstrainedSize = base.GetPreferredSize(Size.Empty);
				unconstrainedSize.Width += c_arrowRightOffset;
				unconstrainedSize.Height = Math.Max(unconstrainedSize.Height, c_arrowHeight + 5);
				AutoSizeMode = oldAutoSizeMode;
				m_cachedUnconstrainedSize = unconstrainedSize;
			}
			return m_cachedUnconstrainedSize;
		}
	}
}
