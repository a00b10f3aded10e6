/*
 * Extends the WinForms list view with per-cell tooltips, column width measurement, access to
 * native column formats and sub-item images, and optional double buffering. Tooltip texts are kept
 * in a dictionary keyed by item and sub-item. A change to that map, and a resize, column change,
 * scroll or navigation key while a tooltip window exists, only sets a flag and posts WM_NULL to
 * the control. WndProc sees that WM_NULL and queues DoPostponedWork through BeginInvoke, which
 * clears the flag and rebuilds the native tooltip window with one tool per cell rectangle.
 * OnHandleCreated also runs the postponed work, so entries added before the handle exists are
 * applied once it does.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Elnerex.UI.Controls
{
	public class ListView : System.Windows.Forms.ListView // ListView with some extensions for sub-items
	{
		/// <summary>
		/// Decided once per instance: on a remote session double buffering is left off, and WndProc
		/// then passes WM_ERASEBKGND to the base control.
		/// </summary>
		public bool UseDoubleBuffer { get; } = !SystemInformation.TerminalServerSession;

		private const int c_textPadding = 6;
		/// <summary>
		/// Native tooltip window handle; IntPtr.Zero means none exists, which HasToolTipControl
		/// tests and DestroyToolTip restores.
		/// </summary>
		private IntPtr m_wndToolTip = IntPtr.Zero;
		/// <summary>
		/// Passed to TTM_SETMAXTIPWIDTH only when the tooltip window is created, so a new value
		/// takes effect at the next rebuild.
		/// </summary>
		private int m_subItemTooltipMaxWidth = 500;
		private Dictionary<Tuple<ListViewItem, ListViewItem.ListViewSubItem>, string> m_subItemToolTips = new Dictionary<Tuple<ListViewItem, ListViewItem.ListViewSubItem>, string>();
		/// <summary>
		/// Set when the tooltip zones are stale; cleared just before UpdateToolTipZones runs, so
		/// one rebuild consumes every request made so far.
		/// </summary>
		private bool m_postponeUpdateToolTipZones;


		public ListView()
		{
			// Paints fully in WM_PAINT into an off-screen buffer; the matching suppression of
			// background erasing is in WndProc.
			if (UseDoubleBuffer)
			{
				SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
			}
		}

		/// <summary>
		/// Maximum width of tooltip for sub-item
		/// </summary>
		public int SubItemTooltipMaxWidth
		{
			set
			{
				// Assigning the current value again requests no rebuild.
				if (m_subItemTooltipMaxWidth != value)
				{
					m_subItemTooltipMaxWidth = value;

					PostponUpdateToolTipZones();
				}
			}
			get
			{
				return m_subItemTooltipMaxWidth;
			}
		}

		public Keys LastKeyPressed { get; set; }

		/// <summary>
		/// Adds tooltip to the ListView sub-item
		/// </summary>
		/// <param name="item">Parent item</param>
		/// <param name="subItem">ListView sub-item</param>
		/// <param name="tooltip">Tooltip text for sub-item</param>
		public void AddSubItemTooltip(ListViewItem item, ListViewItem.ListViewSubItem subItem, string tooltip)
		{
			// Indexer assignment, so adding a tooltip for a pair that already has one replaces its
			// text instead of throwing.
			m_subItemToolTips[new Tuple<ListViewItem, ListViewItem.ListViewSubItem>(item, subItem)] = tooltip;

			PostponUpdateToolTipZones();
		}

		/// <summary>
		/// Removes sub-item tooltip
		/// </summary>
		/// <param name="item">Parent item</param>
		/// <param name="subItem">ListView sub-item</param>
		public void RemoveSubItemTooltip(ListViewItem item, ListViewItem.ListViewSubItem subItem)
		{
			// Removing a pair that has no tooltip changes nothing, but a rebuild is still
			// requested.
			m_subItemToolTips.Remove(new Tuple<ListViewItem, ListViewItem.ListViewSubItem>(item, subItem));

			PostponUpdateToolTipZones();
		}

		/// <summary>
		/// Removes tooltips related to all subitems of specified item
		/// </summary>
		/// <param name="item">Item to remove subitem tooltips for</param>
		public void RemoveSubItemTooltips(ListViewItem item)
		{
			// Keys are collected first because removing entries while enumerating the dictionary
			// would invalidate the enumerator.
			List<Tuple<ListViewItem, ListViewItem.ListViewSubItem>> keysForRemove = new List<Tuple<ListViewItem, ListViewItem.ListViewSubItem>>();

			foreach (var pair in m_subItemToolTips)
			{
				if (pair.Key.Item1 == item)
				{
					keysForRemove.Add(pair.Key);
				}
			}

			// A rebuild is requested only when at least one entry was removed.
			if (keysForRemove.Any())
			{
				keysForRemove.ForEach(key => m_subItemToolTips.Remove(key));

				PostponUpdateToolTipZones();
			}
		}

		/// <summary>
		/// Removes tooltips for all sub-items
		/// </summary>
		public void RemoveAllSubItemTooltips()
		{
			m_subItemToolTips.Clear();

			PostponUpdateToolTipZones();
		}

		/// <summary>
		/// Composes tooltip area for each sub-item
		/// </summary>
		public void RecalculateSubItemsTooltipsLayout()
		{
			// Rebuilds at once instead of waiting for the posted WM_NULL; skipped when there is
			// neither a window to clear nor an entry to add. Clearing the flag first stops an
			// already queued DoPostponedWork from rebuilding again.
			if (HasToolTipControl() || m_subItemToolTips.Any())
			{
				m_postponeUpdateToolTipZones = false;
				UpdateToolTipZones();
			}
		}


		public int GetPreferableColumnWidth(string text)
		{
			int width = 0;
			using (Graphics graphics = CreateGraphics())
			{
				width = GetPreferableColumnWidth(graphics, Font, text);
			}
			return width;
		}

		public int GetPreferableColumnNameWidth(ColumnHeader column)
		{
			return GetPreferableColumnWidth(column.Text);
		}

		public int GetPreferableColumnContentWidth(ColumnHeader column)
		{
			int width = 0;

			// A column that does not belong to this list view gives 0.
			int index = Columns.IndexOf(column);
			if (index < 0)
				return width;

			using (Graphics graphics = CreateGraphics())
			foreach (ListViewItem item in Items.Cast<ListViewItem>())
			{
				// Precondition: every item needs a sub-item at this index, otherwise the SubItems
				// indexer throws.
				var subItem = item.SubItems[index];
				// With UseItemStyleForSubItems the item's font applies to every cell; otherwise
				// the sub-item's own font, then the control font. The widest cell wins: widths 40,
				// 95 and 60 give 95.
				var font = (item.UseItemStyleForSubItems ? item.Font : subItem.Font) ?? Font;
				int curWidth = GetPreferableColumnWidth(graphics, font, subItem.Text);

				width = Math.Max(width, curWidth);
			}

			return width;
		}

		public void SetFixedColumm(ColumnHeader column)
		{
			// Columns.IndexOf is used as the native column index; a column not in this list view
			// is ignored.
			var index = Columns.IndexOf(column);
			if (index < 0)
				return;

			WinApi.LVCOLUMN column_ = new WinApi.LVCOLUMN();
			column_.mask = 1;
			// HDF_CENTER and HDF_FIXEDWIDTH are written into the column format with LVM_SETCOLUMN.
			column_.fmt = WinApi.HDF_CENTER | WinApi.HDF_FIXEDWIDTH;

			// The struct is copied into a fresh unmanaged block for the message and freed right
			// after; fDeleteOld is false because the block holds nothing to release.
			var info = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinApi.LVCOLUMN)));
			Marshal.StructureToPtr(column_, info, false);
			WinApi.SendMessage(Handle, WinApi.LVM_SETCOLUMN, new IntPtr(index), info);
			Marshal.FreeHGlobal(info);
		}

		/// <summary>
		/// Reads the format back with LVM_GETCOLUMN and tests the HDF_FIXEDWIDTH bit; a column not
		/// in this list view gives false.
		/// </summary>
		public bool IsFixedColumm(ColumnHeader column)
		{
			var isFixed = false;

			var index = Columns.IndexOf(column);
			if (index < 0)
				return isFixed;

			WinApi.LVCOLUMN column_ = new WinApi.LVCOLUMN();
			column_.mask = 1;
			column_.fmt = 0;

			var info = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinApi.LVCOLUMN)));
			Marshal.StructureToPtr(column_, info, false);
			WinApi.SendMessage(Handle, WinApi.LVM_GETCOLUMN, new IntPtr(index), info);
			// The answer must be read out of unmanaged memory before FreeHGlobal, since the
			// control wrote it into that block.
			WinApi.LVCOLUMN column_2 = (WinApi.LVCOLUMN)Marshal.PtrToStructure(info, typeof(WinApi.LVCOLUMN));
			Marshal.FreeHGlobal(info);

			isFixed = (column_2.fmt & WinApi.HDF_FIXEDWIDTH) != 0;

			return isFixed;
		}

		public void SetImageFixedColumm(ColumnHeader column, int imageIndex)
		{
			var index = Columns.IndexOf(column);
			if (index < 0)
				return;

			WinApi.LVCOLUMN column_ = new WinApi.LVCOLUMN();
			column_.mask = WinApi.LVCF_FMT | WinApi.LVCF_IMAGE;
			// Besides the fixed, centered format, this sets a column image, shown to the right of
			// the header text.
			column_.fmt = WinApi.HDF_CENTER | WinApi.HDF_FIXEDWIDTH | WinApi.LVCFMT_IMAGE | WinApi.LVCFMT_BITMAP_ON_RIGHT;
			column_.iImage = imageIndex;

			var info = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinApi.LVCOLUMN)));
			Marshal.StructureToPtr(column_, info, false);
			WinApi.SendMessage(Handle, WinApi.LVM_SETCOLUMN, new IntPtr(index), info);
			Marshal.FreeHGlobal(info);
		}

		public int GetSubItemImageIndex(ListViewItem item, ListViewItem.ListViewSubItem subItem)
		{
			// Gives -1 when the item is not in a list view or the sub-item is not among its
			// sub-items; otherwise the control's LVM_GETITEM answer for that cell.
			Tuple<int, int> index = GetIndex(item, subItem);
			if (index.Item1 < 0 || index.Item2 < 0)
				return -1;

			WinApi.LVITEM info_ = new WinApi.LVITEM();
			info_.mask = WinApi.LVIF_IMAGE;
			info_.iItem = index.Item1;
			info_.iSubItem = index.Item2;
			info_.iImage = 0;
			info_.lParam = IntPtr.Zero;

			var info = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinApi.LVITEM)));
			Marshal.StructureToPtr(info_, info, false);
			WinApi.SendMessage(Handle, WinApi.LVM_GETITEM, IntPtr.Zero, info);
			WinApi.LVITEM info_2 = (WinApi.LVITEM)Marshal.PtrToStructure(info, typeof(WinApi.LVITEM));
			Marshal.FreeHGlobal(info);

			return info_2.iImage;
		}

		public void SetSubItemImageIndex(ListViewItem item, ListViewItem.ListViewSubItem subItem, int imageIndex)
		{
			Tuple<int, int> index = GetIndex(item, subItem);
			if (index.Item1 < 0 || index.Item2 < 0)
				return;

			// LVS_EX_SUBITEMIMAGES passed as both mask and value turns on images in sub-items,
			// without which only the first column shows one.
			IntPtr wParam = new IntPtr(WinApi.LVS_EX_SUBITEMIMAGES);
			WinApi.SendMessage(Handle, WinApi.LVM_SETEXTENDEDLISTVIEWSTYLE, wParam, wParam);

			// Only LVIF_IMAGE is in the mask, so the other fields are zeroed and the control
			// ignores them.
			WinApi.LVITEM info_ = new WinApi.LVITEM();
			info_.mask = WinApi.LVIF_IMAGE;
			info_.iItem = index.Item1;
			info_.iSubItem = index.Item2;
			info_.state = 0;
			info_.stateMask = 0;
			info_.pszText = string.Empty;
			info_.cchTextMax = 0;
			info_.iImage = imageIndex;
			info_.lParam = IntPtr.Zero;
			info_.iIndent = 0;
			info_.iGroupId = 0;
			info_.cColumns = 0;
			info_.puColumns = IntPtr.Zero;

			var info = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinApi.LVITEM)));
			Marshal.StructureToPtr(info_, info, false);
			WinApi.SendMessage(Handle, WinApi.LVM_SETITEM, IntPtr.Zero, info);
			Marshal.FreeHGlobal(info);
		}


		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// The native tooltip window is destroyed only on explicit disposal; the base call
				// then releases the list view itself.
				DestroyToolTip();
			}

			base.Dispose(disposing);
		}

		protected override void WndProc(ref Message m)
		{
			// With double buffering WM_ERASEBKGND is swallowed so the background is not erased
			// outside the buffered paint. Every other message reaches the base first, so a scroll
			// or key has already moved the cells when the rebuild is requested.
			if (!UseDoubleBuffer || m.Msg != WinApi.StandardMessages.WM_ERASEBKGND)
			{
				base.WndProc(ref m);
			}

			// Need to update tooltips on scroll and navigation key events
			if (HasToolTipControl())
			{
				bool needUpdate = false;

				// Scrolling and navigation keys move cells on screen while tool rectangles are
				// fixed client coordinates, so they must be rebuilt.
				switch (m.Msg)
				{
				case WinApi.StandardMessages.WM_VSCROLL:
				case WinApi.StandardMessages.WM_HSCROLL:
				case WinApi.StandardMessages.MOUSEWHEEL:
					needUpdate = true;
					break;

				case WinApi.StandardMessages.WM_KEYDOWN:
					int keyCode = m.WParam.ToInt32();
					if (keyCode == (int)Keys.PageUp ||
						keyCode == (int)Keys.PageDown ||
						keyCode == (int)Keys.End ||
						keyCode == (int)Keys.Home ||
						keyCode == (int)Keys.Left ||
						keyCode == (int)Keys.Up ||
						keyCode == (int)Keys.Right ||
						keyCode == (int)Keys.Down)
					{
						needUpdate = true;
					}
					break;
				}

				if (needUpdate)
				{
					PostponUpdateToolTipZones();
				}
			}

			// WM_NULL is the wake-up posted by PostponUpdateToolTipZones. Several posts collapse
			// into one rebuild, because DoPostponedWork clears the flag and later queued calls
			// find it false.
			if ((WinApi.StandardMessages.WM_NULL == m.Msg) && HasPostponedWork())
			{
				BeginInvoke(new Action(DoPostponedWork)); // we cann't do this work in current message thread, because window may not be validated yet
			}
		}

		public override bool PreProcessMessage(ref Message msg)
		{
			if (msg.Msg == WinApi.StandardMessages.WM_KEYDOWN) // to handle ENTER and ESCAPE key pressed events during label editing
			{
				// Holds the raw key code while a label is edited so AfterLabelEdit handlers can
				// tell Enter from Escape.
				LastKeyPressed = (Keys)(int)msg.WParam;
			}

			return base.PreProcessMessage(ref msg);
		}

		protected override void OnAfterLabelEdit(LabelEditEventArgs e)
		{
			base.OnAfterLabelEdit(e);

			// Reset only after the base has raised AfterLabelEdit, so its handlers still see the
			// key that ended the edit.
			LastKeyPressed = Keys.None;
		}

		protected override void OnHandleCreated(EventArgs e)
		{
			base.OnHandleCreated(e);

			// Applies requests made before the handle existed, when PostponUpdateToolTipZones
			// could set the flag but not post.
			DoPostponedWork();
		}

		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);

			// Without a tooltip window there are no zones to move, so layout changes alone do not
			// create one.
			if (HasToolTipControl())
			{
				PostponUpdateToolTipZones();
			}
		}

		protected override void OnColumnReordered(ColumnReorderedEventArgs e)
		{
			base.OnColumnReordered(e);

			if (HasToolTipControl())
			{
				PostponUpdateToolTipZones();
			}
		}

		protected override void OnColumnWidthChanged(ColumnWidthChangedEventArgs e)
		{
			base.OnColumnWidthChanged(e);

			if (HasToolTipControl())
			{
				PostponUpdateToolTipZones();
			}
		}


		private bool HasToolTipControl()
		{
			return m_wndToolTip != IntPtr.Zero;
		}

		private void CreateToolTip()
		{
			if (HasToolTipControl())
				return;

			// The window is owned by this list view; int.MinValue is the Win32 CW_USEDEFAULT value
			// for position and size. A zero handle throws Win32Exception with the last Win32
			// error.
			m_wndToolTip = WinApi.CreateWindowEx(WinApi.WS_EX_TOPMOST, WinApi.WC_TOOLTIPS, string.Empty, WinApi.WS_POPUP | WinApi.TTS_ALWAYSTIP | WinApi.TTS_NOPREFIX, int.MinValue, int.MinValue, int.MinValue, int.MinValue, Handle, 0, 0, 0);
			if (m_wndToolTip == IntPtr.Zero)
				throw new Win32Exception();

			// Puts the tip above other topmost windows without moving, sizing or activating it.
			if (!WinApi.SetWindowPos(m_wndToolTip, WinApi.HWND_TOPMOST, 0, 0, 0, 0, WinApi.SWP_NOACTIVATE | WinApi.SWP_NOSIZE | WinApi.SWP_NOMOVE))
				throw new Win32Exception();

			WinApi.SendMessage(m_wndToolTip, WinApi.TTM_SETMAXTIPWIDTH, IntPtr.Zero, new IntPtr(SubItemTooltipMaxWidth));
		}

		private void DestroyToolTip()
		{
			if (!HasToolTipControl())
				return;

			// Destroying the window also drops every tool registered on it, which is why
			// UpdateToolTipZones rebuilds from scratch.
			WinApi.DestroyWindow(m_wndToolTip);
			m_wndToolTip = IntPtr.Zero;
		}

		private void PostponUpdateToolTipZones()
		{
			m_postponeUpdateToolTipZones = true;

			// Before the handle exists there is no window to post to; OnHandleCreated picks up the
			// flag instead.
			if (IsHandleCreated)
			{
				WinApi.PostMessage(Handle, WinApi.StandardMessages.WM_NULL, IntPtr.Zero, IntPtr.Zero); // it'll trigger the postponed work in WndProc
			}
		}

		private bool HasPostponedWork()
		{
			return m_postponeUpdateToolTipZones;
		}

		private void DoPostponedWork()
		{
			if (m_postponeUpdateToolTipZones)
			{
				m_postponeUpdateToolTipZones = false;
				UpdateToolTipZones();
			}
		}

		private void UpdateToolTipZones()
		{
			// Destroy then create leaves an empty tooltip window, so no rectangle from before a
			// scroll or resize lingers.
			DestroyToolTip();
			CreateToolTip();

			//----- Add tool for each sub-item tooltip area
			int toolId = 0;
			foreach (var pair in m_subItemToolTips)
			{
				ListViewItem item = pair.Key.Item1;
				if (item == null)
					continue;

				ListViewItem.ListViewSubItem subItem = pair.Key.Item2;
				if (subItem == null)
					continue;

				// Entries whose item left the list or whose sub-item no longer belongs to it are
				// skipped but kept, so they apply again if the cell returns.
				Tuple<int, int> index = GetIndex(item, subItem);
				if (index.Item1 < 0 || index.Item2 < 0)
					continue;

				// Client coordinates at this moment, which is why any scroll, resize or column
				// change needs a rebuild.
				Rectangle bounds = subItem.Bounds;

				var toolInfo = new WinApi.TOOLINFO();
				toolInfo.cbSize = Marshal.SizeOf(typeof(WinApi.TOOLINFO));
				toolInfo.uFlags = WinApi.TTF_TRANSPARENT | WinApi.TTF_SUBCLASS; // For automatically handling tooltip control messages
				toolInfo.hwnd = Handle;
				// Each tool gets the next number of a running count, so no two cells share an id.
				toolInfo.id = new IntPtr(++toolId);
				toolInfo.rect = new WinApi.RECT { Left = bounds.Left, Top = bounds.Top, Right = bounds.Right, Bottom = bounds.Bottom };
				toolInfo.text = pair.Value;

				// The block is sized by cbSize, the marshalled size, so it matches what the
				// control reads.
				var info = Marshal.AllocHGlobal(toolInfo.cbSize);
				Marshal.StructureToPtr(toolInfo, info, false);
				WinApi.SendMessage(m_wndToolTip, WinApi.TTM_ADDTOOL, IntPtr.Zero, info);
				Marshal.FreeHGlobal(info);
			}
		}

		private Tuple<int, int> GetIndex(ListViewItem item, ListViewItem.ListViewSubItem subItem)
		{
			// (-1, -1) when the item is in no list view; the second value is -1 when the sub-item
			// is not in the item. The third item's second cell gives (2, 1).
			var retCode = Tuple.Create(-1, -1);
			int itemIndex = item.Index;
			if (itemIndex >= 0)
			{
				int subItemIndex = item.SubItems.IndexOf(subItem);
				retCode = Tuple.Create(itemIndex, subItemIndex);
			}
			return retCode;
		}


		public int GetPreferableColumnWidth(Graphics graphics, Font font, string text)
		{
			// Measured text width plus c_textPadding scaled by DpiUtilities.ScaleByDpi for this
			// graphics; a null font falls back to the control font. Text measuring 80 pixels with
			// padding scaled to 6 gives 86.
			return TextRenderer.MeasureText(graphics, text, font ?? Font).Width + DpiUtilities.ScaleByDpi(c_textPadding, graphics);
		}
	}
}
