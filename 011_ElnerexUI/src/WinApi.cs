/*
 * Declares the Win32 constants, marshalled structures and user32 entry points that the controls
 * use to send messages to native windows, plus one helper built on them. Messages go out through
 * SendMessage or PostMessage with these IDs, and the structures carry list view column, item and
 * tooltip data across the call. ModifyStyle pairs the private GetWindowLong and SetWindowLong
 * imports with a SetWindowPos frame refresh, so a style change also shows on screen.
 */
using System;
using System.Runtime.InteropServices;

namespace Elnerex.UI
{
	/// <summary>
	/// The Win32 messages, styles, structures and functions that the controls send to native
	/// windows (list view columns and items, tooltips, window styles, redraw).
	/// </summary>
	internal static class WinApi
	{
		internal static class StandardMessages
		{
			public const int WM_NULL = 0x0000;
			public const int WM_SETREDRAW = 0x000B;
			public const int WM_ERASEBKGND = 0x0014;
			public const int WM_KEYDOWN = 0x0100;
			public const int WM_HSCROLL = 0x0114;
			public const int WM_VSCROLL = 0x0115;
			public const int MOUSEWHEEL = 0x020A;
		}

		/// <summary>
		/// The list view message IDs below are offsets from this private base, so changing it
		/// shifts every LVM_ value.
		/// </summary>
		private const int LVM_FIRST = 0x1000;
		public const int LVM_SETEXTENDEDLISTVIEWSTYLE = LVM_FIRST + 54;
		public const int LVM_GETITEM = LVM_FIRST + 75;
		public const int LVM_SETITEM = LVM_FIRST + 76;
		public const int LVM_GETCOLUMN = LVM_FIRST + 95;
		public const int LVM_SETCOLUMN = LVM_FIRST + 96;
		public const int LVS_EX_SUBITEMIMAGES = 0x0002;
		public const int LVIF_IMAGE = 0x0002;
		public const int LVCF_FMT = 0x0001;
		public const int LVCF_IMAGE = 0x0010;
		public const int LVCFMT_IMAGE = 0x0800;
		public const int LVCFMT_BITMAP_ON_RIGHT = 0x1000;
		public const int HDF_CENTER = 0x0002;
		public const int HDF_FIXEDWIDTH = 0x0100;

		public const string WC_TOOLTIPS = "tooltips_class32";
		public const int WS_EX_TOPMOST = 0x0008;
		/// <summary>
		/// The style's high bit doesn't fit in a positive int, so the unchecked cast stores it as a
		/// negative value with the same bits for the native call.
		/// </summary>
		public const int WS_POPUP = unchecked((int)0x80000000);
		public const int GWL_STYLE = -16;
		public const int TTS_ALWAYSTIP = 0x01;
		public const int TTS_NOPREFIX = 0x02;
		public const int TTF_SUBCLASS = 0x0010;
		public const int TTF_TRANSPARENT = 0x0100;
		private const int WM_USER = 0x0400;
		public const int TTM_SETMAXTIPWIDTH = WM_USER + 24;
		public const int TTM_ADDTOOL = WM_USER + 50;
		public const int CB_SETCUEBANNER = 0x1703;

		public static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
		public const int SWP_NOSIZE = 0x0001;
		public const int SWP_NOMOVE = 0x0002;
		public const int SWP_NOZORDER = 0x0004;
		public const int SWP_NOACTIVATE = 0x0010;
		public const int SWP_FRAMECHANGED = 0x0020;

		/// <summary>
		/// Sequential layout keeps the fields in declaration order, and the native side reads them
		/// by position; reordering or retyping a field breaks every call that passes the struct.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;
		}

		/// <summary>
		/// CharSet.Unicode marshals pszText as a wide-character string; the mask bits (LVCF_*) tell
		/// the list view which fields to read or fill.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct LVCOLUMN
		{
			public int mask;
			public int fmt;
			public int cx;
			public string pszText;
			public int cchTextMax;
			public int iSubItem;
			public int iImage;
			public int iOrder;
		}

		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct LVITEM
		{
			public int mask;
			public int iItem;
			public int iSubItem;
			public int state;
			public int stateMask;
			public string pszText;
			public int cchTextMax;
			public int iImage;
			public IntPtr lParam;
			public int iIndent;
			public int iGroupId;
			public int cColumns;
			public IntPtr puColumns;
		}

		/// <summary>
		/// cbSize must hold the marshalled size of this struct, because the tooltip control reads
		/// it to know which layout it was given.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct TOOLINFO
		{
			public int cbSize;
			public int uFlags;
			public IntPtr hwnd;
			public IntPtr id;
			public RECT rect;
			public IntPtr hinst;
			public string text;
			public IntPtr lParam;
		}

		[DllImport("user32.dll")]
		public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

		[DllImport("user32.dll")]
		public static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

		/// <summary>
		/// SetLastError lets Marshal.GetLastWin32Error report why this call failed; imports without
		/// it don't keep that error.
		/// </summary>
		[DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern IntPtr CreateWindowEx(int exStyle, string className, string windowName, int style,
			int x, int y, int width, int height, IntPtr parent, int menu, int instance, int param);

		[DllImport("user32.dll", SetLastError = true)]
		public static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int x, int y, int cx, int cy, int flags);

		[DllImport("user32.dll")]
		public static extern bool DestroyWindow(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern bool InvalidateRect(IntPtr hWnd, IntPtr rect, bool erase);

		[DllImport("user32.dll", EntryPoint = "GetWindowLong")]
		private static extern int GetWindowLong(IntPtr hWnd, int index);

		[DllImport("user32.dll", EntryPoint = "SetWindowLong")]
		private static extern int SetWindowLong(IntPtr hWnd, int index, int value);

		/// <summary>
		/// Takes the <paramref name="remove"/> bits out of the window style and puts the
		/// <paramref name="add"/> bits in, then has the frame redrawn.
		/// </summary>
		public static bool ModifyStyle(IntPtr hWnd, int remove, int add)
		{
			int style = GetWindowLong(hWnd, GWL_STYLE);
			// For example, style 1010, remove 0010 and add 0100 give (1010 & ~0010) | 0100 = 1100;
			// a bit named in both remove and add ends up set, because add is applied last.
			int newStyle = (style & ~remove) | add;
			// An unchanged style returns false and skips both the write and the frame refresh.
			if (newStyle == style)
				return false;
			SetWindowLong(hWnd, GWL_STYLE, newStyle);
			// NOSIZE, NOMOVE, NOZORDER and NOACTIVATE make the zero arguments and the insert-after
			// handle ignored, so only SWP_FRAMECHANGED acts and the window recomputes its frame
			// for the new style.
			SetWindowPos(hWnd, IntPtr.Zero, 0, 0, 0, 0, SWP_NOSIZE | SWP_NOMOVE | SWP_NOZORDER | SWP_NOACTIVATE | SWP_FRAMECHANGED);
			return true;
		}
	}
}
