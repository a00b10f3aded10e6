namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// Order of currency symbol, number and optional space; implicit values 0 to 3 depend on order.
    /// </summary>
    public enum PositiveCurrencyRepresentation
    {
        SymbolNumber,
        NumberSymbol,
        SymbolSpaceNumber,
        NumberSpaceSymbol,

        // The same layouts under the names the spreadsheet number-format code uses.
        SymbolBeforeValue = SymbolNumber,
        SymbolAfterValue = NumberSymbol,
        SymbolBeforeValueWithSpace = SymbolSpaceNumber,
        SymbolAfterValueWithSpace = NumberSpaceSymbol
    }
}
