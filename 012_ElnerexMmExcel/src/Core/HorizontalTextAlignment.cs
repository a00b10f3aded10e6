namespace Elnerex.MmExcel.Core {
    // Keep in sync with MapData.HorizontalTextAlignment.
    public enum HorizontalTextAlignment {
        /// <summary>
        /// Left is 0 and the default; the order must match MapData.HorizontalTextAlignment.
        /// </summary>
        Left,
        Center,
        Right,
        Justify
    }
}
