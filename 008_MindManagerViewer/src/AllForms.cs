using System;
using System.IO;
using System.Reflection;

namespace MindManagerViewer
{
    /// <summary>
    /// Folders and files that the viewer shares between its parts. ViewerComponent.ExtractIcons
    /// sets the paths from the host's local folder.
    /// </summary>
    public static class AllForms
    {
        public static string TEMPFOLDER = string.Empty;
        public static string TEMPFOLDERPOLLING = string.Empty;
        public static string TEMPFOLDERNEWSAVES = string.Empty;
        public static string IMAGESFOLDER = string.Empty;
        public static string ICON_BROWSER_PATH = string.Empty;
        public static string ICON_BROWSER_PATH_32 = string.Empty;

        /// <summary>
        /// The log4net configuration file, "Mm8Browser.log4net.config" beside the add-in's assembly.
        /// </summary>
        public static FileInfo GetConfigurationFileInfo()
        {
            string folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            return new FileInfo(Path.Combine(folder, "Mm8Browser.log4net.config"));
        }

        /// <summary>
        /// Resolves a relative path against a base folder, taking out the "." and ".." parts:
        /// "..\b\c.pdf" against "C:\Maps\a\" gives "C:\Maps\b\c.pdf". With no base the relative
        /// path comes back as it is. The result uses the base's separator.
        /// </summary>
        public static string GetPathWithoutRelation(string relativePath, string basePath)
        {
            if (string.IsNullOrEmpty(basePath))
                return relativePath;

            char separator = basePath.Contains("/") && !basePath.Contains("\\") ? '/' : '\\';
            char[] separators = new[] { '\\', '/' };
            var parts = new System.Collections.Generic.List<string>(basePath.TrimEnd(separators).Split(separators));
            foreach (string part in relativePath.Split(separators))
            {
                if (part == "..")
                {
                    if (parts.Count > 1)
                        parts.RemoveAt(parts.Count - 1);
                }
                else if (part != "." && part.Length > 0)
                {
                    parts.Add(part);
                }
            }
            return string.Join(separator.ToString(), parts);
        }
    }
}
