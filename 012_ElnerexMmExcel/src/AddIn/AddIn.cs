using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Globalization;

using Extensibility;
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid.Excel;
using Elnerex.IO.Utilities;
using Elnerex.MmExcel.Properties;
using Elnerex.MmExcel.UI;
using Application = Elnerex.MindManager.Interop.Application;

namespace Elnerex.MmExcel.AddIn
{
    /// <summary>
    /// The add-in class of the Excel/CSV add-in: on connection it registers the Excel and CSV
    /// export filters and the import command with the host, on disconnection it removes them.
    /// </summary>
    [ComVisible(true),
    Guid("2C7A41D5-5E0B-4C8E-9F4B-7B1E52A3C6D0"),
    ProgId(ProgId)]
    public class AddIn : IDTExtensibility2
    {
        internal const string ProgId = "Elnerex.MmExcel.22";

        private InteractiveExcelExportFilter m_excelExportFilter;
        private InteractiveCSVExportFilter m_csvExportFilter;
        private InteractiveImport m_import;

        /// <summary>
        /// The add-in's own registry key (per user), beside the host's.
        /// </summary>
        internal static string RegistryKey => MmRegistryUtilities.MmRegistrySoftwareLocation + @"\AddIns\" + ProgId;

        /// <summary>
        /// Where the add-in's classes log (the library's and the grid IO's logger alike).
        /// </summary>
        internal static AddInLogger Logger { get; } = new AddInLogger();

        /// <summary>
        /// The add-in's temporary files; removed on disconnection.
        /// </summary>
        internal static ITempFileCollection TempCollection { get; private set; }

        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            try
            {
                var host = (Application)application;
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(host.MindManagerLanguage);
                TempCollection = new TempFileCollection(ProgId);
                ExcelUtils.AddInRegistryKey = RegistryKey;

                m_excelExportFilter = new InteractiveExcelExportFilter(host);
                m_csvExportFilter = new InteractiveCSVExportFilter(host);
                m_import = new InteractiveImport(host);
            }
            catch (Exception se)
            {
                Notifications.ExceptionBox(se, Resources.ExcelDisplayName);
            }
        }

        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            try
            {
                m_import?.Dispose();
                m_csvExportFilter?.Dispose();
                m_excelExportFilter?.Dispose();
                m_import = null;
                m_csvExportFilter = null;
                m_excelExportFilter = null;
                TempCollection?.Dispose();
                TempCollection = null;
            }
            catch (Exception se)
            {
                Notifications.ExceptionBox(se, Resources.ExcelDisplayName);
            }
        }

        public void OnAddInsUpdate(ref Array custom)
        {
            // Not used.
        }

        public void OnStartupComplete(ref Array custom)
        {
            // Not used.
        }

        public void OnBeginShutdown(ref Array custom)
        {
            // Not used.
        }
    }

    /// <summary>
    /// The add-in's logger: one object for both logger interfaces (the library's and the grid IO's).
    /// </summary>
    internal class AddInLogger : Elnerex.IO.Log.ClientLogger, ILogger
    {
        internal AddInLogger()
            : base("Elnerex.MmExcel")
        {
        }
    }
}
