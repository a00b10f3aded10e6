namespace Elnerex.MmWordAddIn.Data
{
    /// <summary>
    /// The kind of an export data item; the export that listed its members is not part of the
    /// add-in, and nothing here names one.
    /// </summary>
    internal enum ExportDataItemType
    {
    }
}
