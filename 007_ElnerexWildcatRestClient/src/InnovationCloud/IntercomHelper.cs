/*
 * Computes an HMAC-SHA256 of a string with a fixed key, taking both as UTF-8, and returns the
 * 32-byte result as lowercase hex.
 */
using System.Text;
using System.Security.Cryptography;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    public static class IntercomHelper
    {
        public static string HMACSHA256HashString(string stringToHash)
        {
            string HMACSHA256Key = "YOUR_INTERCOM_SECRET_KEY";
            byte[] keyBuffer = Encoding.UTF8.GetBytes(HMACSHA256Key);
            byte[] bytes = Encoding.UTF8.GetBytes(stringToHash);
            using (HMACSHA256 hmac = new HMACSHA256(keyBuffer))
            {
                hmac.ComputeHash(bytes);
                // The hash from the user id will be a 256 bit stream, to encode as hex we'll get 64 characters
                byte[] hash = hmac.Hash;
                StringBuilder builder = new StringBuilder();
                for (int i = 0; i < hash.Length; i++)
                {
                    // "x2" writes each byte as two lowercase hex digits with a leading zero, so
                    // byte 10 becomes "0a" and no digit is lost.
                    builder.Append(hash[i].ToString("x2"));
                }
                return builder.ToString();
            }            
        }
    }
}
