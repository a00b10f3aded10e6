namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Name helpers of RemoteFileUtils.TrimFilenameLength.
    /// </summary>
    internal static class StringExtensions
    {
        /// <summary>
        /// The text cut to at most maxLength characters (none for a negative length).
        /// </summary>
        internal static string Truncate(this string text, int maxLength)
        {
            maxLength = maxLength < 0 ? 0 : maxLength;
            return text.Length <= maxLength ? text : text.Substring(0, maxLength);
        }

        /// <summary>
        /// The name with the extension (".mmap", with its dot) appended.
        /// </summary>
        internal static string AddExtension(this string name, string extension)
        {
            return name + (extension ?? string.Empty);
        }
    }
}
