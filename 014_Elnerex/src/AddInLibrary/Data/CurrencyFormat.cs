/*
 * Holds the display settings for money values, whose four properties start at the public default
 * constants, so a new instance needs no setup and callers can reset a value to its constant.
 */
namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// How money values are shown: symbol, decimal places and where the symbol and sign go.
    /// </summary>
    public class CurrencyFormat
    {
        public const string DefaultCurrencySymbol = "$";
        public const int DefaultDecimalPlaces = 2;
        public const PositiveCurrencyRepresentation DefaultPositiveRepresentation = PositiveCurrencyRepresentation.SymbolNumber;
        public const NegativeCurrencyRepresentation DefaultNegativeRepresentation = NegativeCurrencyRepresentation.ParenthesisSymbolNumber;

        /// <summary>
        /// These are plain auto-properties with no checks, so any symbol, even an empty one, and
        /// any decimal count can be stored.
        /// </summary>
        public string Symbol { get; set; } = DefaultCurrencySymbol;
        public int DecimalPaces { get; set; } = DefaultDecimalPlaces;
        public PositiveCurrencyRepresentation PositiveRepresentation { get; set; } = DefaultPositiveRepresentation;
        public NegativeCurrencyRepresentation NegativeRepresentation { get; set; } = DefaultNegativeRepresentation;
    }
}
