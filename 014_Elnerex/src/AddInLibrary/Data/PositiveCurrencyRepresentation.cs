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
        NumberSpaceSymbol
    }
}
