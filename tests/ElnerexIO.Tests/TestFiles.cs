/*
 * Gives each test file a new temporary folder and collects the exceptions a component logs, so
 * tests can count them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Elnerex.IO.Log;

namespace ElnerexIO.Tests
{
    internal static class TestFiles
    {
        internal static string Path(string name)
        {
            // The "N" format yields 32 hex digits with no dashes; because every call makes a new
            // folder, the same file name can be reused safely.
            var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ElnerexIO.Tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return System.IO.Path.Combine(folder, name);
        }
    }

    internal class RecordingLogger : ILogger
    {
        public List<Exception> Exceptions { get; } = new List<Exception>();

        public void LogError(string entry, string description = null) { }

        public void LogInfo(string entry, string description = null) { }

        /// <summary>
        /// Only exceptions are recorded; errors and info entries are dropped.
        /// </summary>
        public void LogException(Exception e, string description = null) => Exceptions.Add(e);
    }
}
