/*
 * Helpers for file-system paths: creating temporary and uniquely named directories, choosing a
 * free file name, checking recursively whether a directory is empty, and validating, comparing and
 * resolving paths. Most methods catch every exception and return false or an unchanged value
 * instead of throwing.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Text.RegularExpressions;

namespace Elnerex
{
    public static class FileUtilities
    {
        /// <summary>
        /// Creates a new directory with a random name under the user temp folder and returns its
        /// path, and the caller must delete it.
        /// </summary>
        public static string GetTemporaryDirectory()
        {
            var temporaryDirectoryName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(temporaryDirectoryName);
            return temporaryDirectoryName;
        }

        public static string GetUniqueDirectory(string path, string suggestedName)
        {
            string invalidPathChars = new string(Path.GetInvalidPathChars());
            var regex = new Regex(string.Format("[{0}]", Regex.Escape(invalidPathChars)));

            string modifiedPath = regex.Replace(path, "");
            string modifiedSuggestedName = regex.Replace(suggestedName, "");

            string result = Path.Combine(modifiedPath, modifiedSuggestedName);
            int counter = 1;
            while (Directory.Exists(result))
            {
                // The counter is pre-incremented, so the first retry uses suffix (2): if Report
                // exists the result is Report (2), then Report (3).
                result = Path.Combine(modifiedPath, string.Format("{0} ({1})", modifiedSuggestedName, ++counter));
            }
            // Unlike MakeUniqueFilename, this method creates the chosen directory, so the returned
            // path exists.
            Directory.CreateDirectory(result);
            return result;
        }

        public static string MakeUniqueFilename(string path, string suggestedName)
        {
            string invalidFileChars = new string(Path.GetInvalidFileNameChars());
            var regex = new Regex(string.Format("[{0}]", Regex.Escape(invalidFileChars)));

            // The name is cleaned with the stricter file-name set, which also removes separators,
            // while the path only loses invalid path characters.
            string modifiedFileName = regex.Replace(suggestedName, "");

            string invalidPathChars = new string(Path.GetInvalidPathChars());
            regex = new Regex(string.Format("[{0}]", Regex.Escape(invalidPathChars)));

            string modifiedPath = regex.Replace(path, "");

            string result = Path.Combine(modifiedPath, modifiedFileName);
            int counter = 1;
            while (File.Exists(result))
            {
                // The number goes before the extension, so with a.txt taken the next candidate is
                // a (2).txt. No file is created; only a name is returned.
                result = Path.Combine(modifiedPath, string.Format("{0} ({1}){2}",
                    Path.GetFileNameWithoutExtension(modifiedFileName),
                    ++counter,
                    Path.GetExtension(modifiedFileName)));
            }
            return result;
        }

        public static void DeleteEmptyDirectory(string directoryPath)
        {
            // Deletion is only tried when the tree holds no files anywhere, and any failure from
            // Directory.Delete is ignored.
            if (IsEmptyDirectory(directoryPath))
            {
                try
                {
                    Directory.Delete(directoryPath);
                }
                catch (Exception)
                {
                   // Nothing to do here
                }
            }
        }

        public static bool IsEmptyDirectory(string directoryPath)
        {
            bool result = false;
            try
            {
                // Recursive: a directory counts as empty when it has no files and every
                // subdirectory passes the same test. Any exception, such as a missing directory,
                // gives false.
                result = !Directory.EnumerateFiles(directoryPath).Any()
                    && Directory.EnumerateDirectories(directoryPath).All(IsEmptyDirectory);
            }
            catch (Exception)
            {
               // Nothing to do here
               // The specified directory may be a file
            }
            return result;
        }

        public static bool IsValidPath(string path, bool allowRelativePaths = false)
        {
            bool isValid = true;
            try
            {
                Path.GetFullPath(path);
                if (!allowRelativePaths)
                {
                    string pathRoot = Path.GetPathRoot(path);
                    // Slashes are trimmed from the root, so C:\x passes with C:, while \x (root \)
                    // and a bare x (no root) both fail.
                    isValid = !string.IsNullOrEmpty(pathRoot.Trim(new[] { '\\', '/' }));
                }
            }
            catch (Exception)
            {
                isValid = false;
            }
            return isValid;
        }

        public static bool IsPathEquals(string path1, string path2)
        {
            bool isPath1Empty = string.IsNullOrEmpty(path1);
            bool isPath2Empty = string.IsNullOrEmpty(path2);
            // Two null or empty paths count as equal, but exactly one empty path does not.
            bool res = isPath1Empty == isPath2Empty;
            if (res && !isPath1Empty)
            {
                try
                {
                    // Both paths are resolved against the current directory and compared
                    // ordinally, ignoring case.
                    res = Path.GetFullPath(path1).Equals(Path.GetFullPath(path2), StringComparison.OrdinalIgnoreCase);
                }
                catch (Exception)
                {
                    res = false;
                }
            }
            return res;
        }

        public static bool TryMakeFullPath(string basePath, string relativePath, out string fullPath)
        {
            var res = true;
            fullPath = relativePath;
            var oldDir = Environment.CurrentDirectory;
            try
            {
                // GetFullPath resolves against the current directory, so it is switched to
                // basePath and restored in finally even on failure. On failure fullPath keeps
                // relativePath.
                Environment.CurrentDirectory = basePath;
                fullPath = Path.GetFullPath(relativePath);
            }
            catch (Exception)
            {
                res = false;
            }
            finally
            {
                Environment.CurrentDirectory = oldDir;
            }
            return res;
        }

        public static bool IsAbsolutePath(string path)
        {
            bool result = false;
            try
            {
                // Unlike IsValidPath, a path such as \x counts as absolute here because it is
                // rooted; exceptions give false.
                result = Path.IsPathRooted(path);
            }
            catch
            {
               // Skip any exceptions
            }
            return result;
        }

        public static string RemoveInvalidPathSymbols(string path)
        {
            return RemoveSymbols(path, Path.GetInvalidPathChars());
        }

        private static string RemoveSymbols(string src, System.Collections.Generic.IEnumerable<char> symbols)
        {
            var sb = new StringBuilder();
            // Keeps characters in order, dropping each one found in symbols.
            foreach (char ch in src)
            {
                if (!symbols.Contains(ch))
                {
                    sb.Append(ch);
                }
            }
            return sb.ToString();
        }
    }
}
