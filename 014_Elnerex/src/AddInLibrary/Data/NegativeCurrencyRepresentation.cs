/*
 * Lists sixteen negative currency layouts, numbered 0 to 15 in declaration order, followed by
 * aliases that reuse those numbers.
 */
namespace Elnerex.AddInLibrary.Data
{
    public enum NegativeCurrencyRepresentation
    {
        /// <summary>
        /// Members without explicit values take 0 to 15 by position, so inserting or reordering one
        /// shifts every later value and every alias bound to it.
        /// </summary>
        ParenthesisSymbolNumber,
        SignSymbolNumber,
        SymbolSignNumber,
        SymbolNumberSign,
        ParenthesisNumberSymbol,
        SignNumberSymbol,
        NumberSignSymbol,
        NumberSymbolSign,
        SignNumberSpaceSymbol,
        SignSymbolSpaceNumber,
        NumberSpaceSymbolSign,
        SymbolSpaceNumberSign,
        SymbolSpaceSignNumber,
        NumberSignSpaceSymbol,
        ParenthesisSymbolSpaceNumber,
        ParenthesisNumberSpaceSymbol,

        // The same layouts under the names the spreadsheet number-format code uses.
        SymbolBeforeValueInBrackets = ParenthesisSymbolNumber,
        /// <summary>
        /// Each alias is the same value as its target, so comparisons and casts cannot tell the two
        /// names apart, and Enum.ToString on such a value may return either name.
        /// </summary>
        MinusBeforeSymbolBeforeValue = SignSymbolNumber,
        SymbolBeforeValueWithMinusAfterValue = SymbolSignNumber,
        SymbolBeforeValueWithMinus = SymbolNumberSign,
        MinusBeforeValueInBracketsAfterValue = ParenthesisNumberSymbol,
        MinusBeforeValueWithSymbolAfterValue = SignNumberSymbol,
        MinusBeforeSymbolAfterValue = NumberSignSymbol,
        SymbolAfterValueWithMinus = NumberSymbolSign,
        MinusBeforeValueWithSymbolWithSpaceAfter = SignNumberSpaceSymbol,
        MinusBeforeSymbolWithSpaceAfterValue = SignSymbolSpaceNumber,
        SymbolAfterwardWithSpaceAndMinus = NumberSpaceSymbolSign,
        SymbolAfterValueWithSpaceAndMinus = SymbolSpaceNumberSign,
        SymbolAndMinusAfterValueWithSpace = SymbolSpaceSignNumber,
        MinusBeforeSymbolWithSpaceBeforeValue = NumberSignSpaceSymbol,
        SymbolBeforeValueInBracketsWithSpaceAfter = ParenthesisSymbolSpaceNumber,
        SymbolBeforeValueInBracketsWithSpaceBefore = ParenthesisNumberSpaceSymbol
    }
}
