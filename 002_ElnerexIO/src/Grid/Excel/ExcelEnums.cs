/*
 * Result codes for validating cell and range names, and categories of hyperlink target. Each
 * enum's first member (Valid or Unknown) has value zero, so a default-initialized variable reads
 * as that member.
 */
namespace Elnerex.IO.Grid.Excel
{
    #region Excel Enumerators
    internal enum CellNameValidation
    {
        Valid,
        Empty,
        InvalidRow,
        InvalidColumn,
        InvalidSymbols,
        ColumnIsOutOfRange,
        RowIsOutOfRange,
        UnknownError,
    }

    internal enum HyperLinkType
    {
        Unknown,
        Web,
        Mail,
        FilePath,
        CellReference,
    }

    internal enum RangeNameValidation
    {
        Valid,
        Empty,
        CellEmpty,
        InvalidSeparation,
        InvalidRow,
        InvalidColumn,
        InvalidSymbols,
        ColumnIsOutOfRange,
        RowIsOutOfRange,
        Unnormalized,
        UnknownError,
    }
    #endregion Excel Enumerators
}
