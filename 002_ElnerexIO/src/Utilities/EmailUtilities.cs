using System;
using System.Net.Mail;

namespace ElnerexUtility
{
    public static class EmailUtilities
    {
        /// <summary>
        /// True for a single plain address such as "a.b@example.com" (an optional "mailto:" is
        /// accepted); display names and lists are not addresses.
        /// </summary>
        public static bool IsValidEmailAddress(string address)
        {
            if (string.IsNullOrWhiteSpace(address))
            {
                return false;
            }
            var text = address.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) ? address.Substring(7) : address;
            try
            {
                var mail = new MailAddress(text);
                return mail.Address == text && mail.Host.Contains(".");
            }
            catch (FormatException)
            {
                return false;
            }
        }
    }
}
