/*
 * Adds the host command that imports an Excel or CSV file into a map, and carries out that import.
 * The command and its button are created with the object and removed on Dispose. UpdateState
 * enables the command, and Click runs the whole flow on the host's thread: pick a file, open a
 * reader, show the wizard over a map controller, then hand the chosen sheet to Import. The reader,
 * map controller and wizard are each disposed by a using block, and any exception ends in an error
 * box.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.IO.Grid;
using Elnerex.MindManager.Interop;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Core.Commands;
using Elnerex.MmExcel.Properties;
using Elnerex.MmExcel.UI;
using Elnerex.MmExcel.UI.Wizard;
using Application = Elnerex.MindManager.Interop.Application;

namespace Elnerex.MmExcel.AddIn
{
    /// <summary>
    /// The import command: asks the host for an Excel or CSV file, lets the import wizard lay out
    /// its grid, then imports it under the selected topic (the central topic when none is
    /// selected) of the active map, or of a new map when none is open.
    /// </summary>
    internal class InteractiveImport : InteractiveBase
    {
        private Command m_command;

        internal InteractiveImport(Application application)
            : base(application)
        {
            m_command = CreateCommand("ImportExcel", Resources.ExcelImportDisplayName, OnClick, OnUpdateState);
        }

        /// <summary>
        /// The command is deleted before base.Dispose runs, because the base removes the ribbon
        /// group only when it has no controls left and then clears Application.
        /// </summary>
        public override void Dispose()
        {
            if (m_command != null)
            {
                DeleteCommand(m_command, OnClick, OnUpdateState);
                m_command = null;
            }
            base.Dispose();
        }

        private void OnUpdateState(ref bool isEnabled, ref bool isChecked)
        {
            isChecked = false;
            // With no map open the command stays enabled, because a click then opens a new map to
            // import into.
            isEnabled = Application.ActiveDocument == null || Application.ActiveDocument.IsEditable;
        }

        private void OnClick()
        {
            string path = ShowFileDialog(MmFileDialogType.mmFileDialogOpen, Resources.ExcelImportDisplayName,
                Resources.ImportFilter, "*.xlsx;*.xlsm;*.xls;*.csv;*.txt");
            if (string.IsNullOrEmpty(path))
            {
                return;
            }
            try
            {
                var settings = new ImportSettings();
                settings.Source.SourcePath = path;
                // A path whose format GetFormat can't tell is read as Excel.
                using (IWorkbookReader workbook = ReadFactory.BuildReader(ReadFactory.GetFormat(path) ?? ReadFormat.Excel, path, AddIn.Logger))
                {
                    // InitializeAsync is waited on synchronously, so the host's thread blocks
                    // while the file is opened.
                    if (workbook == null || !workbook.InitializeAsync().GetAwaiter().GetResult())
                    {
                        Notifications.ErrorBox(string.Format(Resources.Error_ReadFile, path));
                        return;
                    }
                    Document document = Application.ActiveDocument ?? Application.Documents.Add();
                    using (var map = new MapController(document, false) { Logger = AddIn.Logger, TempCollection = AddIn.TempCollection })
                    {
                        using (var wizard = new ImportWizard(settings, workbook, map))
                        {
                            // The wizard fills settings, including the sheet index, before it is
                            // disposed; any result other than OK returns without importing.
                            if (wizard.ShowDialog() != DialogResult.OK)
                            {
                                return;
                            }
                        }
                        // ElementAt throws when the index is past the last sheet, and that
                        // exception lands in the catch below.
                        Import(map, workbook.Sheets.ElementAt(settings.SourceSheetIndex), settings);
                    }
                }
            }
            catch (Exception exc)
            {
                Notifications.ExceptionBox(exc, Resources.ExcelImportDisplayName);
            }
        }

        /// <summary>
        /// Imports the grid under the first selected topic of the map, or its central topic.
        /// </summary>
        internal static bool Import(MapController map, IGridReader grid, ImportSettings settings)
        {
            // The parent topic is disposed only after the command has run.
            using (var parent = map.SelectedTopics.FirstOrDefault() ?? map.VisibleCentralTopic)
            {
                var command = new GridImportCommand(map, grid, settings)
                {
                    Logger = AddIn.Logger,
                    ParentTopic = parent as ITopicWriter
                };
                return command.Execute(CancellationToken.None);
            }
        }
    }
}
