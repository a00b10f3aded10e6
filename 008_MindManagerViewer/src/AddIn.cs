/*
 * Connects the viewer to the host through the COM add-in interface. OnConnection creates and
 * initializes one ViewerComponent, OnDisconnection disposes it, and the IViewer members forward to
 * it. Those members need a connected add-in, since _viewer is null before connection and after
 * disconnection.
 */
using System;
using System.Runtime.InteropServices;
using Extensibility;
using MindManagerViewer.Log;

namespace MindManagerViewer
{
    /// <summary>
    /// The browser add-in the host loads: it starts the viewer on connection and ends it on
    /// disconnection, and offers the viewer to other add-ins as IViewer.
    /// </summary>
    [ComVisible(true),
    Guid("4C972B38-1330-4A98-8BE8-CD2E5A0A2D59"),
    ProgId("Elnerex.Mm8Browser.AddIn")]
    public class AddIn : IDTExtensibility2, IViewer
    {
        private ViewerComponent _viewer;

        internal ViewerComponent Viewer
        {
            get { return _viewer; }
        }

        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            try
            {
                // A failure here is only logged, so the host's connection call does not fail. If
                // Initialize throws, _viewer still holds the half-started component.
                _viewer = new ViewerComponent(application);
                _viewer.Initialize();
            }
            catch (Exception e)
            {
                Logger.Error("Error connecting the add-in [OnConnection].", e);
            }
        }

        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            // Clearing the field after Dispose makes a second disconnection do nothing.
            _viewer?.Dispose();
            _viewer = null;
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }

        public void OpenViewerPane()
        {
            _viewer.OpenViewerPane();
        }

        public void EditDocument(string strPath)
        {
            _viewer.EditDocument(strPath);
        }

        public string BrowserURL
        {
            get { return _viewer.BrowserURL; }
        }

        public event BrowserUrlLoadedEventHandler BrowserUrlLoaded
        {
            // Handlers attach to the current component, so they are lost when a new connection
            // creates a new one.
            add { _viewer.BrowserUrlLoaded += value; }
            remove { _viewer.BrowserUrlLoaded -= value; }
        }
    }
}
