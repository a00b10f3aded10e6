/*
 * Connects a CSV export filter to the add-in. The constructor creates an ExportFilter for the CSV
 * format and subscribes OnExport to its Export event. On each export, OnExport deserializes the
 * settings through a serializer built on the document and passes them to Execute. It writes the
 * settings back only when Execute reports success. Execute builds a map controller and a CSV grid
 * writer for the target path and runs a GridExportCommand synchronously, showing any error in an
 * exception box rather than letting it propagate.
 */
using System;

using Elnerex.MindManager.Interop;
using Application = Elnerex.MindManager.Interop.Application;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Core.Commands;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;
using Elnerex.MmExcel.UI;

namespace Elnerex.MmExcel.AddIn
{
    class InteractiveCSVExportFilter: InteractiveBase
    {
        private const WriteFormat c_format = WriteFormat.CSV;
        /// <summary>
        /// Created in the constructor and released in Dispose; this instance owns it.
        /// </summary>
        ExportFilter m_exportFilter;

        internal InteractiveCSVExportFilter(Application application)
            : base(application)
        {
            m_exportFilter = new ExportFilter(application, c_format);
            m_exportFilter.Export += OnExport;
        }

        public override void Dispose()
        {
            // The handler is detached before the filter is disposed, so the filter's event no
            // longer points back at this instance.
            m_exportFilter.Export -= OnExport;
            m_exportFilter.Dispose();
            base.Dispose();
        }

        // *****************************************************
        // Private Methods
        // *****************************************************
        private void OnExport(Document document, string fileName, out bool isSucceeded)
        {
            using (MapSettingsSerializer exportSettingsSerializer = new MapSettingsSerializer(document, ignoreSettings: false)
            {
                Logger = AddIn.Logger
            })
            {
                ExportSettings exportSettings = exportSettingsSerializer.Deserialize();
                Execute(document, exportSettings, fileName, out isSucceeded);

                // Settings are serialized only after a successful export, so a failed export does
                // not write them back.
                if (isSucceeded)
                {
                    exportSettingsSerializer.Serialize(exportSettings);
                }
            }
        }

        private void Execute(Document document, ExportSettings settings, string filePath, out bool isSucceeded)
        {
            // Starts as false so that every exception other than cancellation leaves the result
            // reported as a failure.
            isSucceeded = false;
            try
            {
                using (MapController mapController = new MapController(document, false)
                {
                    Logger = AddIn.Logger,
                    TempCollection = AddIn.TempCollection
                })
                using (IGridWriter writer = WriterFactory.BuildWriter(WriteFormat.CSV, filePath, AddIn.Logger))
                {
                    GridExportCommand cmd =
                        new GridExportCommand(mapController, writer, settings, false)
                        {
                            Logger = AddIn.Logger,
                        };

                    // Blocks on the asynchronous command with no cancellation token. The writer
                    // and controller are disposed when the using blocks end, after the result is
                    // stored.
                    isSucceeded = cmd.ExecuteAsync(System.Threading.CancellationToken.None).GetAwaiter().GetResult();
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation counts as success here, so OnExport still serializes the settings.
                isSucceeded = true;
            }
            catch (Exception exc)
            {
                Notifications.ExceptionBox(exc, Resources.ExcelExportDisplayName);
            }
        }
    }
}
