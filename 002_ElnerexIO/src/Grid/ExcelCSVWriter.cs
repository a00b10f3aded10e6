/*
 * Defines the write-side contract and its enums. IGridWriter has an Initialize call taking a sheet
 * name and a header flag, and a FinalizeAsync call that accepts a cancellation token and returns a
 * success flag. Between them, Set methods address cells by row and column, and most return bool.
 * The Supports flags let a caller skip images, colors, fonts, links, sheets or comments when a
 * writer cannot hold them. Being IDisposable, a writer must be disposed after use.
 */
using Elnerex.AddInLibrary.Data;
using System;
using System.Drawing;
using System.IO;
using System.Threading.Tasks;
using System.Threading;

namespace Elnerex.IO.Grid
{
    #region CSV Enumerators
    public enum GridDateTimeFormat
    {
        DateOnly,
        TimeOnly,
        DateAndTime,
        /// <summary>
        /// Date and ShortDate share DateOnly's value and Time shares TimeOnly's, so these names are
        /// interchangeable in comparisons and a switch can list only one name per value.
        /// </summary>
        Date = DateOnly,
        Time = TimeOnly,
        ShortDate = DateOnly,
    }

    public enum NoteContentFormat
    {
        PlainText,
        HTML,
        /// <summary>
        /// Alias with the same value as PlainText.
        /// </summary>
        Plain_Text = PlainText,
    }
    #endregion CSV Enumerators

    #region CSV Interfaces
    public interface IGridWriter : IDisposable
    {
        /// <summary>
        /// Capability flags to check before calling the matching Set methods.
        /// </summary>
        bool SupportsImages { get; }

        bool SupportsColors { get; }

        bool SupportsFonts { get; }

        bool SupportsLinks { get; }

        bool SupportsSheets { get; }

        bool SupportsCellComment { get; }

        void Initialize(string name, bool columnsHeader);

        void SetDefaultTextStyle(HorizontalTextAlignment? horizontalAlignment, VerticalTextAlignment? verticalAlignment, bool? wrapped);

        bool SetHeaderTitle(int column, string title);

        bool SetHeaderBackgroundColor(int column, Color color);

        bool SetHeaderTextColor(int column, Color color);

        bool SetHeaderBorderColor(int column, Color color);

        /// <summary>
        /// Both parameters default to null, so a caller can pass only the font family or only the
        /// size.
        /// </summary>
        bool SetHeaderFont(int column, string fontFamilyName = null, float? fontSize = null);

        bool SetHeaderFontStyle(int column, bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null);

        bool SetCellTextValue(int row, int column, string value);

        bool SetCellIntegerValue(int row, int column, int value);

        bool SetCellRealValue(int row, int column, double value, int? formatDecimalPaces = null);

        /// <summary>
        /// Overloaded on int and double. A call with 5 binds to this overload, while 5.0 binds to
        /// the next one.
        /// </summary>
        bool SetCellPercentageValue(int row, int column, int value, int? formatDecimalPaces = null);

        bool SetCellPercentageValue(int row, int column, double value, int? formatDecimalPaces = null);

        bool SetCellCurrencyValue(int row, int column, double value, CurrencyFormat format = null);

        /// <summary>
        /// Without a format argument, the value is written as DateOnly.
        /// </summary>
        bool SetCellDateValue(int row, int column, DateTime value, GridDateTimeFormat format = GridDateTimeFormat.DateOnly);

        bool SetCellBooleanValue(int row, int column, bool value);

        /// <summary>
        /// The image comes from a stream. Size and offset are optional and given in millimetres, as
        /// the parameter names state.
        /// </summary>
        bool SetCellImageValue(int row, int column, Stream value, SizeF? size_mm = null, PointF? offset_mm = null);

        bool SetCellHyperlinkValue(int row, int column, string url);

        /// <summary>
        /// targetSheet defaults to null when the link target is only a row and column.
        /// </summary>
        bool SetCellHyperlinkToCellValue(int row, int column, int targetRow, int targetColumn, string targetSheet = null);

        bool SetCellComments(int row, int column, string htmlComments);

        /// <summary>
        /// sheetName is passed by ref, so the implementation can hand back a name different from
        /// the one requested.
        /// </summary>
        bool SetCellNoteFileSheet(string notePath, ref string sheetName, NoteContentFormat format = NoteContentFormat.HTML);

        bool SetCellNoteSheet(string noteContent, ref string sheetName, NoteContentFormat format = NoteContentFormat.HTML);

        bool SetCellBackgroundColor(int row, int column, Color color);

        bool SetCellTextColor(int row, int column, Color color);

        bool SetCellBorderColor(int row, int column, Color color);

        bool SetCellTextAlignment(int row, int column, HorizontalTextAlignment? horizontalAlignment, VerticalTextAlignment? verticalAlignment);

        bool SetCellTextIndent(int row, int column, int indent);

        bool SetCellTextWrapped(int row, int column, bool wrapped);

        bool SetCellFontStyle(int row, int column, string fontFamilyName, float? size = null, bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null);

        /// <summary>
        /// Extends SetCellFontStyle with a fromPos–toPos span and an optional text color. Every
        /// style argument after fontFamilyName is nullable.
        /// </summary>
        bool SetCellRangeFontStyle(int row, int column, int fromPos, int toPos, string fontFamilyName, float? size = null, bool? isBold = null, bool? isItalic = null, bool? isStrikeout = null, bool? isUnderline = null, Color? textColor = null);

        /// <summary>
        /// The token lets the caller cancel finishing the output. The bool result reports success.
        /// </summary>
        Task<bool> FinalizeAsync(CancellationToken cancellationToken);
    }
    #endregion CSV Interfaces
}
