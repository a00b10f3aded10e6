/*
 * Declares the converter kinds and the stream-in, stream-out contract each converter follows.
 */
using System.IO;

namespace Elnerex.IO.Utilities.Converters
{
    public enum FormatConverter
    {
        HTMLToRTF
    } 

    internal interface IFormatConverter
    {
        FormatConverter FormatConverter { get; }

        Stream Input { get; set; }

        Stream Output { get; set; }

        void Convert();
    }
}
