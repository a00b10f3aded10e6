/*
 * Registers temporary files and directories, optionally with their content, and supplies unique
 * directory paths from an optional base and a suggested name.
 */
using System;

namespace Elnerex.AddInLibrary {
    public interface ITempFileCollection : IDisposable {
        string TempDir { get; }

        void AddFile(string filePath);
        void AddDirectory(string directoryPath, bool withContent = true);

        string GetUniqueDirectory(string baseDirectory = null, string suggestedName = null);
    }
}
