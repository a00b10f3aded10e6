/*
 * Defines the read-side contracts. An IWorkbookReader has a path, overall maximum row and column
 * indexes, and its sheets as IGridReader instances, and it is prepared through InitializeAsync.
 * Each IGridReader answers per-cell queries addressed by row and column. GridValueType is what
 * GetCellValueType reports, so a caller can choose the matching typed getter.
 */
using Elnerex.AddInLibrary.Data;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Elnerex.IO.Grid
{
    #region CSV Enumerators
    public enum GridValueType
    {
        Unknown,

        Null,

        Integer,

        Real,
        /// <summary>
        /// Double shares Real's value, so the two names compare equal and a switch can list only
        /// one of them.
        /// </summary>
        Double = Real,

        Currency,

        Percentage,

        String,

        Bool,

        DateTime,

        Date,

        Time,
    }
    #endregion CSV Enumerators

    #region CSV Interfaces
    public interface IGridReader
    {
        string Name { get; }

        int ColumnsCount { get; }

        int RowsCount { get; }

        GridValueType GetCellValueType(int row, int column);

        object GetCellValue(int row, int column);

        string GetCellValeAsString(int row, int column);

        string GetCellValeAsHTML(int row, int column, bool withHyperlinks = false);

        bool HasCellHyperlinkValue(int row, int column);

        string GetCellHyperlinkValue(int row, int column);

        string GetCellTextValue(int row, int column);

        int GetCellIntegerValue(int row, int column);

        double GetCellRealValue(int row, int column);

        bool GetCellBooleanValue(int row, int column);

        DateTime GetCellDateTimeValue(int row, int column);

        /// <summary>
        /// Returns the value and also hands back a nullable decimal-place count through the out
        /// parameter.
        /// </summary>
        double GetCellPercentageValue(int row, int column, out int? formatDecimalPaces);

        double GetCellCurrencyValue(int row, int column, out CurrencyFormat format);

        bool HasCellBackgroundColor(int row, int column);

        Color GetCellBackgroundColor(int row, int column);
    }

    /// <summary>
    /// Being IDisposable, a workbook reader has to be disposed, for example with a using block.
    /// </summary>
    public interface IWorkbookReader : IDisposable
    {
        string Path { get; }

        int MaxColumnIndex { get; }

        int MaxRowIndex { get; }

        IEnumerable<IGridReader> Sheets { get; }

        /// <summary>
        /// Reports success as a bool result rather than by throwing.
        /// </summary>
        System.Threading.Tasks.Task<bool> InitializeAsync();
    }

    public interface ICSVSettings
    {
        /// <summary>
        /// A char, so only single-character separators can be expressed.
        /// </summary>
        char ColumnSeparator { get; set; }
    }
    #endregion CSV Interfaces
}
