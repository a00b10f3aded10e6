using Microsoft.Win32;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Elnerex.IO.Utilities
{
    /// <summary>
    /// Where the host keeps its registry settings, and helpers to read and protect values there.
    /// The key carries the host's major version, which is this assembly's major version.
    /// </summary>
    public static class MmRegistryUtilities
    {
        /// <summary>
        /// Major version of the host (and of this assembly), e.g. 26.
        /// </summary>
        public static int AssemblyMajorVersion => typeof(MmRegistryUtilities).Assembly.GetName().Version.Major;

        /// <summary>
        /// The host's key relative to a hive, e.g. "Software\Elnerex\MindManager\26".
        /// </summary>
        public static string MmRegistrySoftwareLocation => $@"Software\Elnerex\MindManager\{AssemblyMajorVersion}";

        /// <summary>
        /// The host's per-user key with its hive, for Registry.GetValue/SetValue.
        /// </summary>
        public static string MmRegistryLocation => $@"{Registry.CurrentUser.Name}\{MmRegistrySoftwareLocation}";

        /// <summary>
        /// The per-user "Settings" key with its hive, for Registry.GetValue/SetValue.
        /// </summary>
        public static string MmRegistrySettingsLocation => $@"{MmRegistryLocation}\Settings";

        /// <summary>
        /// Reads a value of the host's "Settings" key: the user's (HKCU) first and, for an
        /// administrative setting, the machine's (HKLM) next. A missing or unconvertible value gives
        /// the default.
        /// </summary>
        public static T ReadMmRegistrySetting<T>(string valueName, T defaultValue, bool adminSetting)
        {
            return TryReadMmRegistrySetting(valueName, adminSetting, out T value) ? value : defaultValue;
        }

        public static T? ReadMmRegistrySetting<T>(string valueName, T? defaultValue, bool adminSetting) where T : struct
        {
            return TryReadMmRegistrySetting(valueName, adminSetting, out T value) ? value : defaultValue;
        }

        private static bool TryReadMmRegistrySetting<T>(string valueName, bool adminSetting, out T value)
        {
            var hives = adminSetting ? new[] { Registry.CurrentUser, Registry.LocalMachine } : new[] { Registry.CurrentUser };
            foreach (var hive in hives)
            {
                try
                {
                    using (var key = hive.OpenSubKey(MmRegistrySoftwareLocation + @"\Settings"))
                    {
                        var raw = key?.GetValue(valueName);
                        if (raw != null)
                        {
                            value = (T)Convert.ChangeType(raw is string s && typeof(T) == typeof(bool) && int.TryParse(s, out var i) ? i : raw, typeof(T));
                            return true;
                        }
                    }
                }
                catch (Exception)
                {
                    // An unreadable key or a value of another type counts as missing.
                }
            }
            value = default;
            return false;
        }

        /// <summary>
        /// Encrypts a value for storage (AES with a key derived from the pass phrase; salt and IV
        /// stored with it) and returns it as base64. Null or empty stays as it is.
        /// </summary>
        public static string EncodeSecureMmRegistryValue(string value, string passPhrase)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            var salt = new byte[16];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(salt);
            }
            using (var aes = CreateAes(passPhrase, salt))
            using (var output = new MemoryStream())
            {
                aes.GenerateIV();
                output.Write(salt, 0, salt.Length);
                output.Write(aes.IV, 0, aes.IV.Length);
                using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    var data = Encoding.UTF8.GetBytes(value);
                    crypto.Write(data, 0, data.Length);
                }
                return Convert.ToBase64String(output.ToArray());
            }
        }

        /// <summary>
        /// Reverses EncodeSecureMmRegistryValue. Null or empty stays as it is; a value that was not
        /// encoded with the same pass phrase throws.
        /// </summary>
        public static string DecodeSecureMmRegistryValue(string value, string passPhrase)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            var data = Convert.FromBase64String(value);
            var salt = new byte[16];
            Array.Copy(data, salt, salt.Length);
            using (var aes = CreateAes(passPhrase, salt))
            {
                var iv = new byte[aes.BlockSize / 8];
                Array.Copy(data, salt.Length, iv, 0, iv.Length);
                aes.IV = iv;
                int offset = salt.Length + iv.Length;
                using (var decryptor = aes.CreateDecryptor())
                {
                    var plain = decryptor.TransformFinalBlock(data, offset, data.Length - offset);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }

        private static Aes CreateAes(string passPhrase, byte[] salt)
        {
            var aes = Aes.Create();
            using (var derive = new Rfc2898DeriveBytes(passPhrase ?? string.Empty, salt, 10000))
            {
                aes.Key = derive.GetBytes(32);
            }
            return aes;
        }
    }
}
