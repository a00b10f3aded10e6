using System;
using System.IO;

using Elnerex.IO.Grid;
using Elnerex.MindManager.Interop;
using Elnerex.MmExcel.Properties;
using Application = Elnerex.MindManager.Interop.Application;

namespace Elnerex.MmExcel.AddIn
{
    /// <summary>
    /// Handles an export: writes the document to the file and tells whether it succeeded.
    /// </summary>
    internal delegate void ExportEventHandler(Document document, string fileName, out bool isSucceeded);

    /// <summary>
    /// An export format offered to the host: an "Export to ..." command that asks for the target
    /// file with the format's filter and hands the active map and the file to the Export handler.
    /// </summary>
    internal class ExportFilter : InteractiveBase
    {
        private Command m_command;
        private readonly WriteFormat m_format;

        internal ExportFilter(Application application, WriteFormat format)
            : base(application)
        {
            m_format = format;
            m_command = CreateCommand(format == WriteFormat.Excel ? "ExportExcel" : "ExportCSV", Caption, OnClick, OnUpdateState);
        }

        internal event ExportEventHandler Export;

        internal string Caption => m_format == WriteFormat.Excel ? Resources.ExcelExportDisplayName : Resources.CSVExportDisplayName;

        internal string Extension => m_format == WriteFormat.Excel ? ".xlsx" : ".csv";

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
            isEnabled = Application.ActiveDocument != null;
        }

        private void OnClick()
        {
            Document document = Application.ActiveDocument;
            if (document == null)
            {
                return;
            }
            string filterName = string.Format(m_format == WriteFormat.Excel ? Resources.ExcelFilter_Format : Resources.CSVFilter_Format, "*" + Extension);
            string fileName = ShowFileDialog(MmFileDialogType.mmFileDialogSaveAs, Caption, filterName, "*" + Extension);
            if (string.IsNullOrEmpty(fileName))
            {
                return;
            }
            if (!string.Equals(Path.GetExtension(fileName), Extension, StringComparison.OrdinalIgnoreCase))
            {
                fileName += Extension;
            }
            bool isSucceeded = false;
            Export?.Invoke(document, fileName, out isSucceeded);
        }
    }
}
