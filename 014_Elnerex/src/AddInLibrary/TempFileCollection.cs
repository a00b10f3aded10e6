using System;
using System.Collections.Generic;
using System.IO;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// Temporary files and folders of an add-in, under a folder of its own in the user's temp
    /// folder. Dispose deletes what was added, then the folder when it is left empty.
    /// </summary>
    public class TempFileCollection : ITempFileCollection
    {
        private readonly List<string> m_files = new List<string>();
        private readonly List<KeyValuePair<string, bool>> m_directories = new List<KeyValuePair<string, bool>>();

        public TempFileCollection(string name)
        {
            TempDir = FileUtilities.GetUniqueDirectory(Path.GetTempPath(), name);
        }

        public string TempDir { get; }

        public void AddFile(string filePath) => m_files.Add(filePath);

        public void AddDirectory(string directoryPath, bool withContent = true) =>
            m_directories.Add(new KeyValuePair<string, bool>(directoryPath, withContent));

        /// <summary>
        /// Creates a new folder named after suggestedName (made unique) in baseDirectory, both
        /// defaulting to TempDir and a new name.
        /// </summary>
        public string GetUniqueDirectory(string baseDirectory = null, string suggestedName = null)
        {
            string directory = baseDirectory ?? TempDir;
            Directory.CreateDirectory(directory);
            return FileUtilities.GetUniqueDirectory(directory, string.IsNullOrEmpty(suggestedName) ? Guid.NewGuid().ToString("N") : suggestedName);
        }

        public void Dispose()
        {
            foreach (string file in m_files)
                Try(() => File.Delete(file));
            foreach (var directory in m_directories)
                Try(() =>
                {
                    if (directory.Value)
                        Directory.Delete(directory.Key, true);
                    else
                        FileUtilities.DeleteEmptyDirectory(directory.Key);
                });
            Try(() => FileUtilities.DeleteEmptyDirectory(TempDir));
            m_files.Clear();
            m_directories.Clear();
        }

        private static void Try(Action action)
        {
            try
            {
                action();
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }
    }
}
