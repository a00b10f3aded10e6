namespace Elnerex.AddInLibrary.Data
{
    public enum MapObjectType
    {
        Unknown,
        Topic,
        Relationship,
        Boundary,
        Background
    }

    /// <summary>
    /// The form of a note's text: plain (Txt, also named Text) or HTML.
    /// </summary>
    public enum FormattedTextType
    {
        Txt,
        Html,
        Text = Txt
    }

    public enum MeasurementUnits
    {
        Metric,
        Imperial
    }
}
