/*
 * Carries what the client needs to open a connection: the server address, the client certificate
 * file and its password, and the values sent as request headers.
 */
using System.IO;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatConnectionSettings
    {
        public string Url { get; set; }
        public string CertificatePath { get; set; }
        public string CertificatePassword { get; set; }
        public string ProductName { get; set; }
        public string Version { get; set; }
        public string ProductComment { get; set; }
        public string AcceptLanguageString { get; set; }

        /// <summary>
        /// Passes only when every value except ProductComment is non-empty and the certificate file
        /// exists; otherwise PrepareToConnect rejects the settings.
        /// </summary>
        internal bool Verify(bool assert = true)
        {
            var result = !(string.IsNullOrEmpty(Url)
                           || string.IsNullOrEmpty(CertificatePath)
                           || string.IsNullOrEmpty(CertificatePassword)
                           || string.IsNullOrEmpty(ProductName)
                           || string.IsNullOrEmpty(Version)
                           || string.IsNullOrEmpty(AcceptLanguageString)
                           || !File.Exists(CertificatePath));

            return result;
        }
    }
}
