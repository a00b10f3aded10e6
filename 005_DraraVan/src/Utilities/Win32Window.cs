/*
 * Wraps a raw window handle as an IWin32Window, so WinForms calls that take an owner window can
 * use it; the handle is not checked.
 */
using System;
using System.Windows.Forms;

namespace DraraVan.Utilities
{
  public class Win32Window : IWin32Window
  {
    private IntPtr _hwnd;

    public Win32Window(IntPtr handle)
    {
      _hwnd = handle;
    }

    #region IWin32Window Members

    public IntPtr Handle
    {
      get { return _hwnd; }
    }

    #endregion
  }
}
