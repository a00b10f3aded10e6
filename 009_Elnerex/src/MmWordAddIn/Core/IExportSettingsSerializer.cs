using Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.Core
{
    /// <summary>
    /// Keeps the export and print settings (of a map).
    /// </summary>
    internal interface IExportSettingsSerializer
    {
        void Serialize(ExportSettings settings);
        void Serialize(PrintSettings settings);
        ExportSettings DeserializeExportSettings();
        PrintSettings DeserializePrintSettings();
    }
}
