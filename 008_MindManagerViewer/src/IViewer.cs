using System.Runtime.InteropServices;

namespace MindManagerViewer
{
    /// <summary>
    /// Raised when the viewer finished loading a page; BrowserURL tells which.
    /// </summary>
    public delegate void BrowserUrlLoadedEventHandler();

    /// <summary>
    /// What other add-ins use of the viewer; they get it from the host by the add-in's ProgId.
    /// </summary>
    [ComVisible(true)]
    public interface IViewer
    {
        void OpenViewerPane();

        void EditDocument(string strPath);

        string BrowserURL { get; }

        event BrowserUrlLoadedEventHandler BrowserUrlLoaded;
    }
}
