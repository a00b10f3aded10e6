/*
 * Wraps a raw window handle as an IWin32Window so forms, such as progress indicators, can be shown
 * owned by that window.
 */
using System;

class Win32Window : System.Windows.Forms.IWin32Window
{
    private IntPtr handle;
    /// <summary>
    /// Accepts a handle given as Int32, as the application's hWnd is passed.
    /// </summary>
    public Win32Window(Int32 hWnd)
    {
        handle = new IntPtr(hWnd);
    }

    public Win32Window(IntPtr hWnd)
    {
        handle = hWnd;
    }

    #region IWin32Window Members

    public virtual IntPtr Handle
    {
        get { return handle; }
    }
    #endregion
}
