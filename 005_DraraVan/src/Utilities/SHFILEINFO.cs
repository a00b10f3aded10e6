using System;
using System.Runtime.InteropServices;

namespace DraraVan.Utilities
{
  /// <summary>
  /// The shell's file information record that Win32.SHGetFileInfo fills (ANSI, as that import is declared).
  /// </summary>
  [StructLayout(LayoutKind.Sequential)]
  public struct SHFILEINFO
  {
    public IntPtr hIcon;
    public int iIcon;
    public uint dwAttributes;
    [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
    public string szDisplayName;
    [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
    public string szTypeName;
  }
}
