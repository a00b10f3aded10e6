/*
 * Loads the Aspose.Cells license once through a lazily created single instance. The constructor
 * runs Init, which AES-decrypts an embedded resource and passes the decrypted stream to
 * License.SetLicense. Any failure is caught and recorded in Inited instead of being thrown, so
 * callers must check Inited.
 */
using Aspose.Cells;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace Elnerex.IO.Grid.Excel
{
    internal class ExcelDataManager
    {
        #region Statics
        /// <summary>
        /// Null until the first Manager call, then kept for all later calls.
        /// </summary>
        private static ExcelDataManager m_manager = null;
        private static readonly object m_managerLock = new object();

        /// <summary>
        /// Resource-name suffix. Exactly one manifest resource must end with it, or Single throws
        /// and Init returns false.
        /// </summary>
        private const string c_managerData = "ExcelManager.enc";
        private const string c_initData = "<ENCRYPTION_KEY_PLACEHOLDER>";
        private const string c_dataPair = "<ENCRYPTION_IV_PLACEHOLDER>";
        #endregion Statics

        private ExcelDataManager()
        {
            // The license result is computed once here and cached for the instance's lifetime.
            Inited = Init();
        }

        internal bool Inited { get; private set; } = false;

        #region Statics

        internal static ExcelDataManager Manager()
        {
            // Locking makes the null check and the creation atomic, so concurrent first calls
            // license only once. A failed Init is cached too, and later calls return that same
            // instance with Inited false.
            lock (m_managerLock)
            {
                if (m_manager == null)
                {
                    m_manager = new ExcelDataManager();
                }

                return m_manager;
            }
        }

        private static bool Init()
        {
            var inited = true;
            try
            {
                var asm = Assembly.GetExecutingAssembly();
                string resName = asm.GetManifestResourceNames().Single(s => s.EndsWith(c_managerData));
                using (AesCryptoServiceProvider csp = new AesCryptoServiceProvider())
                {
                    // Key and IV lengths come from the provider's defaults (32 and 16 bytes). A
                    // string shorter than that yields a shorter array, which the setter rejects,
                    // ending in the catch.
                    csp.Key = ToByteArray(c_initData, csp.Key.Length);
                    csp.IV = ToByteArray(c_dataPair, csp.IV.Length);

                    using (Stream resRdr = asm.GetManifestResourceStream(resName))
                    {
                        using (var cryptStream = new CryptoStream(resRdr, csp.CreateDecryptor(), CryptoStreamMode.Read))
                        {
                            var excelLicense = new License();
                            // A wrong key or a corrupt resource surfaces here as an exception and
                            // is caught below.
                            excelLicense.SetLicense(cryptStream);
                        }
                    }
                }
            }
            catch (Exception)
            {
                inited = false;
            }

            return inited;
        }

        /// <summary>
        /// Cuts the string to maxLength characters and then ASCII-encodes it, with a non-positive
        /// maxLength keeping it whole. Example: "abcdef" with 4 gives the 4 bytes of "abcd", and
        /// with 0 gives 6 bytes.
        /// </summary>
        private static byte[] ToByteArray(string dataString, int maxLength = 0)
        {
            maxLength = maxLength <= 0 ? dataString.Length : maxLength;
            dataString = dataString.Length <= maxLength ? dataString : dataString.Substring(0, maxLength);
            return Encoding.ASCII.GetBytes(dataString);
        }
        #endregion Statics
    }
}
