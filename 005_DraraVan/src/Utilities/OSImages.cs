using System.Runtime.InteropServices;
using System.Drawing;
using System.IO;
using System.CodeDom.Compiler;

namespace DraraVan.Utilities
{
  class Win32
  {
    public const uint SHGFI_ICON = 0x000000100;     // get icon
    public const uint SHGFI_LARGEICON = 0x000000000;     // get large icon
    public const uint SHGFI_SMALLICON = 0x000000001;     // get small icon


    [DllImport("shell32.dll")]
    public static extern System.IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbSizeFileInfo, uint uFlags);
  }

  public sealed class OSImages
  {
    const uint conFILE_ATTRIBUTE_DIRECTORY = 0x00000010;

    public OSImages() {}

    public static Icon GetFileIcon(string fileExtension)
    {
      // An empty extension falls back to the icon of the user's Documents folder.
      if (fileExtension == null || fileExtension.Length == 0)
        return GetFolderIcon(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal));

      TempFileCollection tempFileCollection = new TempFileCollection();
      // The false flag means the collection does not keep the file, so Delete below removes it.
      string fileName = tempFileCollection.AddExtension(fileExtension, false);
      if (fileName.Length > 0)
      {

        // The file must exist for the shell to resolve its type; it is closed at once.
        FileStream stm = File.Create(fileName);  // create a tempfile.
        stm.Close();
   
        SHFILEINFO shinfo = new SHFILEINFO();

        // get the icon for this file.
        try
        {
          Win32.SHGetFileInfo(
            fileName, 0, ref shinfo,
            (uint)Marshal.SizeOf(shinfo),
            Win32.SHGFI_ICON | Win32.SHGFI_LARGEICON);
        }
        catch (System.DllNotFoundException)
        {
          // No Windows shell (Mono elsewhere): the system's application icon stands for every file type.
          return (Icon)SystemIcons.Application.Clone();
        }
        finally
        {
          tempFileCollection.Delete();
        }

        // icon from file.
        return  Icon.FromHandle(shinfo.hIcon);
      }
      else
        return GetFolderIcon(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal));
    }


    public static Icon GetFolderIcon(string folderPath)
    {
      SHFILEINFO shinfo = new SHFILEINFO();

      // get the standard folder icon.
      try
      {
        Win32.SHGetFileInfo(
          folderPath, conFILE_ATTRIBUTE_DIRECTORY, ref shinfo,
          (uint) Marshal.SizeOf(shinfo),
          Win32.SHGFI_ICON |Win32.SHGFI_LARGEICON);
      }
      catch (System.DllNotFoundException)
      {
        // No Windows shell (Mono elsewhere): the system's application icon stands for the folder.
        return (Icon)SystemIcons.Application.Clone();
      }

      return Icon.FromHandle(shinfo.hIcon);
    }
  }
}
