using System;
using System.Drawing;
using System.Windows.Forms;

namespace Elnerex.UI
{
	/// <summary>
	/// Helpers for Windows Forms controls: menus, dialogs placed at a control, redraw suspension and
	/// DPI scaling.
	/// </summary>
	public static class ControlExtensions
	{
		/// <summary>
		/// Opens the menu under the control, left-aligned with it.
		/// </summary>
		public static void ShowMenu(this Control control, ContextMenuStrip menu)
		{
			menu.Show(control, new Point(0, control.Height));
		}

		/// <summary>
		/// Shows the form modally just below the anchor control (above it when there is no room
		/// below), kept inside the anchor's screen.
		/// </summary>
		public static DialogResult ShowDialog(this Form form, IWin32Window owner, Control anchor)
		{
			Rectangle bounds = anchor.RectangleToScreen(anchor.ClientRectangle);
			Rectangle area = Screen.FromControl(anchor).WorkingArea;
			int left = Math.Max(area.Left, Math.Min(bounds.Left, area.Right - form.Width));
			int top = bounds.Bottom + form.Height <= area.Bottom ? bounds.Bottom : Math.Max(area.Top, bounds.Top - form.Height);
			form.StartPosition = FormStartPosition.Manual;
			form.Location = new Point(left, top);
			return form.ShowDialog(owner);
		}

		/// <summary>
		/// Stops the control from redrawing until <see cref="ResumeDrawing"/>.
		/// </summary>
		public static void SuspendDrawing(this Control control)
		{
			NativeWindowUtils.SuspendDrawing(control.Handle);
		}

		/// <summary>
		/// Lets the control redraw again; with <paramref name="redraw"/> it is repainted at once.
		/// </summary>
		public static void ResumeDrawing(this Control control, bool redraw)
		{
			WinApi.SendMessage(control.Handle, WinApi.StandardMessages.WM_SETREDRAW, new IntPtr(1), IntPtr.Zero);
			if (redraw)
			{
				control.Refresh();
			}
		}

		/// <summary>
		/// Scales a size given at 96 DPI to the DPI of the window (of the screen when it is null).
		/// </summary>
		public static Size ScaleByDpi(this Size size, IWin32Window window)
		{
			using (Graphics graphics = Graphics.FromHwnd(window?.Handle ?? IntPtr.Zero))
			{
				return new Size(DpiUtilities.ScaleByDpi(size.Width, graphics), DpiUtilities.ScaleByDpi(size.Height, graphics));
			}
		}
	}

	internal static class DpiUtilities
	{
		/// <summary>
		/// Scales a length given at 96 DPI to the horizontal DPI of the graphics, e.g. 6 at 144 DPI is 9.
		/// </summary>
		public static int ScaleByDpi(int value, Graphics graphics)
		{
			return (int)Math.Round(value * graphics.DpiX / 96f);
		}
	}

	/// <summary>
	/// Redraw suspension for any native window, e.g. the host's main window during a long import.
	/// A zero handle stands for no window (callers pass it when the host has none), so nothing is
	/// done for it.
	/// </summary>
	public static class NativeWindowUtils
	{
		public static void SuspendDrawing(IntPtr handle)
		{
			if (handle == IntPtr.Zero)
				return;
			WinApi.SendMessage(handle, WinApi.StandardMessages.WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero);
		}

		/// <summary>
		/// Lets the window redraw again and repaints it: a Windows Forms window through its own
		/// Refresh, any other by invalidating it.
		/// </summary>
		public static void ResumeDrawing(IntPtr handle)
		{
			if (handle == IntPtr.Zero)
				return;
			WinApi.SendMessage(handle, WinApi.StandardMessages.WM_SETREDRAW, new IntPtr(1), IntPtr.Zero);
			Control control = Control.FromHandle(handle);
			if (control != null)
			{
				control.Refresh();
			}
			else
			{
				WinApi.InvalidateRect(handle, IntPtr.Zero, true);
			}
		}
	}

	public static class StringExtensions
	{
		/// <summary>
		/// Cuts the text to at most <paramref name="maxLength"/> characters, the last of them being
		/// the ellipsis ("…" when null); shorter text is returned as it is.
		/// </summary>
		public static string Truncate(this string text, int maxLength, string ellipsis)
		{
			ellipsis = ellipsis ?? "\u2026";
			if (string.IsNullOrEmpty(text) || text.Length <= maxLength)
				return text;
			return text.Substring(0, Math.Max(0, maxLength - ellipsis.Length)) + ellipsis;
		}
	}

	/// <summary>
	/// The host's user interface as the host hands it to an add-in.
	/// </summary>
	public interface IApplicationUIHost
	{
	}
}
