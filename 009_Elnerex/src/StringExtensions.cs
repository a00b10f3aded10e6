using System.Text.RegularExpressions;

namespace Elnerex
{
    internal static class StringExtensions
    {
        /// <summary>
        /// The text with each run of line breaks (\r, \n, \v) made one space.
        /// </summary>
        internal static string GetSingleLineText(this string text)
        {
            return text == null ? null : Regex.Replace(text, @"[\r\n\v]+", " ");
        }
    }
}
