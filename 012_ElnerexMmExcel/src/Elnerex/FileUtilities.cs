/*
 * Static helpers for file-system paths. They create a random temporary directory, and they pick a
 * free directory or file name by appending " (n)" counters after stripping characters that are
 * invalid in paths or names. They also test whether a directory tree holds no files, delete such a
 * directory, check that a path is well formed and rooted, and compare two paths by their full
 * form. Most helpers swallow exceptions and turn them into a false or no-op result.
 */
using System;
using System.IO;
using System.Linq;

namespace Elnerex
{
    public static class FileUtilities
    {
        public static string GetTemporaryDirectory()
        {
            // The directory name comes from Path.GetRandomFileName under the user's temp path, and
            // the directory is created before its path is returned.
            string tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(tempDirectory);
            return tempDirectory;
        }

        public static string GetUniqueDirectory(string path, string suggestedName)
        {
            string invalidPathChars = new string(Path.GetInvalidPathChars());
            // Builds a character class from the escaped invalid path characters, so each
            // occurrence is removed individually.
            var regex = new System.Text.RegularExpressions.Regex(string.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(invalidPathChars)));
            string strippedPath = regex.Replace(path, "");
            suggestedName = regex.Replace(suggestedName, "");
            string filename = System.IO.Path.Combine(strippedPath, suggestedName);

            int i = 1;
            while (System.IO.Directory.Exists(filename))
            {
                // The counter is incremented before use, so the first retry is "Name (2)":
                // "Report" becomes "Report (2)", then "Report (3)".
                filename = System.IO.Path.Combine(strippedPath, string.Format("{0} ({1})", suggestedName, (i = i + 1)));
            }
            // Unlike MakeUniqueFilename, this method creates the chosen directory before returning
            // it.
            System.IO.Directory.CreateDirectory(filename);
            return filename;
        }

        public static string MakeUniqueFilename(string path, string suggestedName)
        {
            string invalidFilenameChars = new string(Path.GetInvalidFileNameChars());
            var regex = new System.Text.RegularExpressions.Regex(string.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(invalidFilenameChars)));
            // The name is stripped of invalid file-name characters, which include separators; the
            // path is stripped only of invalid path characters.
            suggestedName = regex.Replace(suggestedName, "");
            string invalidPathChars = new string(Path.GetInvalidPathChars());
            var regexPath = new System.Text.RegularExpressions.Regex(string.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(invalidPathChars)));
            string strippedPath = regexPath.Replace(path, "");
            string filename = Path.Combine(strippedPath, suggestedName);

            int i = 1;
            while ((System.IO.File.Exists(filename)))
            {
                // The counter goes before the extension: "data.csv" becomes "data (2).csv", then
                // "data (3).csv". The file itself is not created.
                filename = System.IO.Path.Combine(strippedPath, string.Format("{0} ({1}){2}", System.IO.Path.GetFileNameWithoutExtension(suggestedName), (i = i + 1), System.IO.Path.GetExtension(suggestedName)));
            }

            return filename;
        }

        /// <summary>
        /// Deletes a directory if it is empty (and can be deleted).
        /// </summary>
        /// <param name="directoryPath">Path to the directory.</param>
        public static void DeleteEmptyDirectory(string directoryPath)
        {
            if (IsEmptyDirectory(directoryPath))
            {
                try
                {
                    // Any failure to delete is ignored, leaving the directory in place.
                    Directory.Delete(directoryPath);
                }
                catch (Exception) { }
            }
        }

        public static bool IsEmptyDirectory(string directoryPath)
        {
            bool hasNoFiles = false;
            try
            {
                // Recursive: a directory counts as empty when it has no files and every
                // subdirectory is empty by this same test, so a tree of empty folders is empty.
                if ((!System.IO.Directory.EnumerateFiles(directoryPath).Any()) &&
                    System.IO.Directory.EnumerateDirectories(directoryPath).All(IsEmptyDirectory))
                {
                    hasNoFiles = true;
                }
            }
            catch (Exception)
            { }

            return hasNoFiles;
        }

        public static bool IsValidPath(string path, bool allowRelativePaths = false)
        {
            bool isValid = true;

            try
            {
                // The full path is computed only so that malformed or null input throws and is
                // reported as invalid; the result is not used.
                string fullPath = Path.GetFullPath(path);

                if (!allowRelativePaths)
                    isValid = !string.IsNullOrEmpty(Path.GetPathRoot(path).Trim(new[] { '\\', '/' }));
            }
            catch (Exception)
            {
                isValid = false;
            }

            return isValid;
        }

        public static bool IsPathEquals(string path1, string path2)
        {
            bool path1IsNullOrEmpty = string.IsNullOrEmpty(path1);
            bool path2IsNullOrEmpty = string.IsNullOrEmpty(path2);

            // Two null or empty paths are equal, and one empty path never equals a non-empty one.
            bool equals = (path1IsNullOrEmpty == path2IsNullOrEmpty);
            if (equals && !path1IsNullOrEmpty)
            {
                try
                {
                    // Both paths are resolved to full form and compared case-insensitively, so
                    // "C:\A\..\b" equals "c:\B". Relative paths resolve against the current
                    // directory.
                    equals = Path.GetFullPath(path1).Equals(Path.GetFullPath(path2), StringComparison.OrdinalIgnoreCase);
                }
                catch (Exception)
                {
                    equals = false;
                }
            }

            return equals;
        }
    }
}
