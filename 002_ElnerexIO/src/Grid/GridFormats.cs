using System.Globalization;

namespace Elnerex.IO.Grid
{
    /// <summary>
    /// File formats a grid can be read from.
    /// </summary>
    public enum ReadFormat
    {
        Excel,
        CSV,
    }

    /// <summary>
    /// File formats a grid can be written to.
    /// </summary>
    public enum WriteFormat
    {
        Excel,
        CSV,
    }

    /// <summary>
    /// Settings of a CSV reader: the column separator and the culture used to parse numbers and
    /// dates (null: the reader's default).
    /// </summary>
    public interface ICSVReadSettings : ICSVSettings
    {
        CultureInfo CultureInfo { get; set; }
    }
}
