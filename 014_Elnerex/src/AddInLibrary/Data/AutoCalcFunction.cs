namespace Elnerex.AddInLibrary.Data {
    // Keep in sync with MapData.CategoryFunction.
    public enum AutoCalcFunction {
        Off,
        Sum,
        Average,
        Count,
        Min,
        Max
    }
}
