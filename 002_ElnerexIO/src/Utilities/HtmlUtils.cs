using System.Text.RegularExpressions;

namespace Elnerex.IO.Utilities
{
    public static class HtmlUtils
    {
        /// <summary>
        /// The inner HTML of the body element, or the whole text when it has no body.
        /// </summary>
        public static string GetBodyContent(string html)
        {
            var match = Regex.Match(html ?? string.Empty, @"<body[^>]*>(.*)</body\s*>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            return match.Success ? match.Groups[1].Value : html ?? string.Empty;
        }
    }
}
