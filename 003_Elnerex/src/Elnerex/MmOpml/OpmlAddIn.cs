#region Namespaces
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Extensibility;
using Elnerex.MindManager.Interop;
using System.Threading;
using System.Globalization;
using Application = Elnerex.MindManager.Interop.Application;
#endregion

namespace Elnerex.MmOpml
{
    /// <summary>
    /// The addin class for the OPML add-in
    /// </summary>
    [CLSCompliant(false)]
    [ComVisible(true),
    Guid("8A09F3F6-AC87-4E39-B621-DE98981ADF30"),
    ProgId("Elnerex.MmOpml.26"),
    ]
    public class OpmlAddIn : IDTExtensibility2
    {
        private OpmlExportCommand _exportCommand;
        private OpmlImportCommand _importCommand;
        private Application _application;

        /// <summary>
        /// Constructs a new instance of the OpmlAddIn class.
        /// </summary>
        public OpmlAddIn()
        {
        }

        /// <summary>
        /// Gets the "friendly" name of the MindManager add-in.
        /// </summary>
        public string DisplayName
        {
            get
            {
                return MmOpml.DisplayName;
            }
        }

        /// <summary>
        /// Gets the MindManager application for the add-in instance.
        /// </summary>
        public Application Application
        {
            get { return _application; }
        }

        /// <summary>
        /// Gets the ProgID of the MindManager add-in.
        /// </summary>
        public string ProgramId
        {
            get
            {
                // Reads the ProgId from this class's attribute, so the value follows any change to
                // the attribute.
                string progId = ((ProgIdAttribute)TypeDescriptor.GetAttributes(this.GetType())[typeof(ProgIdAttribute)]).Value;
                string programId = progId;
                int lastIndex = progId.LastIndexOf('.');
                // Drops the last dotted segment, so "Elnerex.MmOpml.26" becomes "Elnerex.MmOpml".
                if (lastIndex > 0)
                {
                    programId = progId.Substring(0, lastIndex);
                }
                return programId;
            }
        }

        /// <summary>
        /// Called when the MindManager add-in is connected to MindManager.
        /// </summary>
        /// <param name="application">The application object.</param>
        /// <param name="connectMode">How the MindManager add-in was connected.</param>
        /// <param name="addInInst">The add-in instance.</param>
        /// <param name="custom">An array to allow for custom parameters.</param>
        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            try
            {
                // Throws InvalidCastException, reported through HandleError, when the host object
                // is not the interop Application.
                _application = (Application)application;

                // Optimization: Using the CurrentUICulture is more efficient than reading it from MindManager each time it needs to be read.
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(_application.MindManagerLanguage);
                OnCreateCommands();
            }
            catch (Exception se)
            {
                // Errors are shown in a message box instead of being thrown back to the host, so a
                // failed connect leaves the add-in loaded but without commands.
                this.HandleError(se);
            }
        }

        /// <summary>
        /// Called when the MindManager add-in is disconnected from MindManager.
        /// </summary>
        /// <param name="disconnectMode">How the MindManager add-in was disconnected.</param>
        /// <param name="custom">An array to allow for custom parameters.</param>
        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            try
            {
                // Commands are removed before the application reference is released, because they
                // still hold and use it.
                OnDeleteCommands();
                ComUtilities.Release(_application);
                _application = null;
            }
            catch (Exception se)
            {
                this.HandleError(se);
            }
        }

        /// <summary>
        /// Called when another MindManager add-in added or removed. Not used yet. Reserved.
        /// </summary>
        /// <param name="custom">An array to allow for custom parameters.</param>
        public void OnAddInsUpdate(ref Array custom)
        {
            // Not used. Reserved.
        }

        /// <summary>
        /// Called after all add-ins have been connected.
        /// </summary>
        /// <param name="custom">An array to allow for custom parameters.</param>
        public void OnStartupComplete(ref Array custom)
        {
            // Not used.
        }

        /// <summary>
        /// Called when MindManager is about to close (before add-ins are disconnected).
        /// </summary>
        /// <param name="custom">An array to allow for custom parameters.</param>
        public void OnBeginShutdown(ref Array custom)
        {
            // Not used.
        }

        /// <summary>
        /// Creates the add-in menu structure.
        /// </summary>
        /// <remarks>
        /// You should override this method to create your add-in user interface.
        /// </remarks>
        public void OnCreateCommands()
        {
            _exportCommand = new OpmlExportCommand(this);
            _importCommand = new OpmlImportCommand(this);
        }

        /// <summary>
        /// Deletes the add-in menu structure.
        /// </summary>
        /// <remarks>
        /// You should override this method to delete your add-in user interface.
        /// </remarks>
        public void OnDeleteCommands()
        {
            // Throws if OnCreateCommands never ran (for example, a failed connection), and the
            // catch then reports it as an error.
            _exportCommand.Dispose();
            _importCommand.Dispose();
        }

        /// <summary>
        /// Method for displaying any unhandled exceptions.
        /// </summary>
        /// <param name="se">The unhandled exception.</param>
        /// <remarks>
        /// You should override this method to provide additional error handling.
        /// </remarks>
        public void HandleError(Exception se)
        {
            MessageBoxOptions options = 0;
            // A null owner leaves the message box unparented from the host window.
            MessageBox.Show(
                (IWin32Window)null,
                se.Message,
                this.DisplayName,
                MessageBoxButtons.OK,
                MessageBoxIcon.Hand,
                MessageBoxDefaultButton.Button1,
                options);
        }
    }
}
