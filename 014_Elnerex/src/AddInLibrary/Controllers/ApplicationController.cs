using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Generic;
using System.Linq;
using IWin32Window = System.Windows.Forms.IWin32Window;

namespace Elnerex.AddInLibrary.Controllers
{
    /// <summary>
    /// The host program as the add-ins see it: its maps, its architecture, options, main window and
    /// notifications. The maps it hands out share its Logger and TempCollection.
    /// </summary>
    public class ApplicationController : IApplication, IApplicationWindows, INotification
    {
        private Application m_application;

        public ApplicationController(Application application)
        {
            m_application = application ?? throw new ArgumentNullException(nameof(application));
        }

        public ILogger Logger { get; set; }
        public ITempFileCollection TempCollection { get; set; }

        public ApplicationArchitecture Architecture => MmUtils.ToApplicationArchitecture(m_application.Architecture);

        public IEnumerable<IMapReader> Maps => m_application.Documents.Cast<Document>().Select(d => (IMapReader)CreateMap(d, false)).ToList();

        public IMapReader ActiveMap => m_application.ActiveDocument == null ? null : CreateMap(m_application.ActiveDocument, false);

        /// <summary>
        /// Opens a new empty map in the host (the host makes it the active one).
        /// </summary>
        public IMapReader CreateNewMap()
        {
            Document document = m_application.Documents.Add();
            return CreateMap(document, true);
        }

        public IApplicationOptions ApplicationOptions => new Options(m_application.Options);

        public IWin32Window MainWindow => new HostWindow(new IntPtr(m_application.hWnd));

        public void ShowNotification(string title, string message)
        {
            m_application.NotificationsDialog.ShowNotification(title, message, MmNotificationsDialogOptions.mmNotificationsDialogOptionsDefault);
        }

        public void Dispose()
        {
            ComUtilities.Release(m_application);
            m_application = null;
        }

        private MapController CreateMap(Document document, bool ownDocument) =>
            new MapController(document, ownDocument) { Logger = Logger, TempCollection = TempCollection };

        /// <summary>
        /// The host's options: the units it measures in.
        /// </summary>
        private class Options : IApplicationOptions
        {
            private readonly HostOptions m_options;
            internal Options(HostOptions options) { m_options = options; }
            public MeasurementUnits MeasurementUnits =>
                m_options.MeasurementUnits == MmMeasurementUnits.mmMeasurementUnitsImperial ? MeasurementUnits.Imperial : MeasurementUnits.Metric;
            public void Dispose() { }
        }

        private class HostWindow : IWin32Window
        {
            internal HostWindow(IntPtr handle) { Handle = handle; }
            public IntPtr Handle { get; }
        }
    }
}
