namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// Values are fixed explicitly; keep them when adding members.
    /// </summary>
    public enum HorizontalTextAlignment
    {
        Left = 0,
        Center = 1,
        Right = 2,
        Justify = 3,
        // The grid writer's (Elnerex.IO) name for the same alignment.
        Justified = Justify
    }

    public enum VerticalTextAlignment
    {
        Top = 0,
        Center = 1,
        Bottom = 2,
        Justify = 3,
        // The grid writer's (Elnerex.IO) names for the same alignments.
        Middle = Center,
        Justified = Justify
    }
}
