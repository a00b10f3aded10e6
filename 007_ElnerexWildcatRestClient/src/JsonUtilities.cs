/*
 * Serializes an object to a UTF-8 JSON string, converts a millisecond timestamp into a DateTime,
 * and escapes backslashes and double quotes in a string.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization.Json;
using System.IO;

namespace Elnerex.Wildcat.RestClient
{
    internal static class JsonUtilities
    {
        public static string CreateJsonString(object o)
        {
            // Uses the runtime type of the argument, so a null argument throws
            // NullReferenceException.
            DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(o.GetType());
            using (MemoryStream ms = new MemoryStream())
            {
                jsonSerializer.WriteObject(ms, o);
                return Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        public static DateTime ConvertTimeDate(long? javaTimeStamp)
        {
            if (javaTimeStamp.HasValue)
            {
                var convertedDate = new DateTime(1970, 1, 1, 0, 0, 0, 0);
                // Milliseconds become fractional seconds; for example, 1500 adds 1.5 seconds to
                // the base instant. A null timestamp returns default(DateTime).
                return convertedDate.AddSeconds(javaTimeStamp.Value / 1000.0);
            }
            return new DateTime();
        }

        public static string ConvertSpecialCharacters(string inputString)
        {
            // Backslashes are doubled before quotes are escaped; in the reverse order the
            // backslash added before each quote would be doubled too. For example, a"b\c becomes
            // a\"b\\c.
            return inputString.Replace(@"\", @"\\").Replace("\"", "\\\"");
        }
    }
}
