using System;

namespace Elnerex.IO.Utilities.Converters
{
    public static class Base64
    {
        /// <summary>
        /// Base64 with the URL- and file-name-safe alphabet of RFC 4648 section 5 ('-' and '_'),
        /// without padding.
        /// </summary>
        public static string ToRFC4648Section5(byte[] data)
        {
            return Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }
    }
}
