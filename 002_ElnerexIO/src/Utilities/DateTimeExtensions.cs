using System;
using System.Globalization;

namespace Elnerex.IO.Utilities
{
    public static class DateTimeExtensions
    {
        /// <summary>
        /// The time in UTC as ISO 8601, e.g. "2024-05-01T08:30:00.0000000Z"; an unspecified kind
        /// counts as local time.
        /// </summary>
        public static string ToISO8601String(this DateTime value)
        {
            return value.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Parses an ISO 8601 text, keeping its kind (Z gives UTC); null or anything else gives null.
        /// </summary>
        public static DateTime? ParseISO8601String(this string value)
        {
            return DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var result) ? result : (DateTime?)null;
        }

        public static DateTime BeginOfDayDate(this DateTime value)
        {
            return value.Date;
        }

        /// <summary>
        /// The last tick of the same day, e.g. 23:59:59.9999999.
        /// </summary>
        public static DateTime EndOfDayDate(this DateTime value)
        {
            return value.Date.AddDays(1).AddTicks(-1);
        }

        /// <summary>
        /// Converts a UTC (or unspecified, taken as UTC) time to local time; a local time stays.
        /// </summary>
        public static DateTime UtcToLocalTime(this DateTime value)
        {
            return value.Kind == DateTimeKind.Local ? value : DateTime.SpecifyKind(value, DateTimeKind.Utc).ToLocalTime();
        }
    }
}
