using System;
using System.IO;
using System.Linq;

namespace MindManagerViewer
{
    public enum DocType
    {
        Other,
        MindManagerDocument
    }

    /// <summary>
    /// Sorts addresses and file names by the kind of document they point to.
    /// </summary>
    public static class DocTypeExtensions
    {
        private static readonly string[] MindManagerExtensions = { ".mmap", ".mmat", ".mmas", ".mmmp" };
        private static readonly string[] OpenExternalExtensions = { ".exe", ".com", ".bat", ".cmd", ".msi", ".lnk", ".zip", ".rar", ".7z" };
        private static readonly string[] OfficeExtensions = { ".doc", ".docx", ".docm", ".dot", ".dotx", ".xls", ".xlsx", ".xlsm", ".xlt", ".xltx", ".ppt", ".pptx", ".pptm", ".pps", ".ppsx", ".one", ".vsd", ".vsdx", ".mpp" };
        private static readonly string[] OfficeSchemes = { "ms-word:", "ms-excel:", "ms-powerpoint:", "ms-visio:", "ms-project:", "onenote:" };

        /// <summary>
        /// The extension of the file or URL path, lowered, without query or fragment.
        /// </summary>
        private static string Extension(string url)
        {
            string path = url ?? string.Empty;
            int end = path.IndexOfAny(new[] { '?', '#' });
            if (end > -1)
                path = path.Substring(0, end);
            int slash = path.LastIndexOfAny(new[] { '/', '\\' });
            int dot = path.LastIndexOf('.');
            return dot > slash ? path.Substring(dot).ToLowerInvariant() : string.Empty;
        }

        public static DocType GetFileType(this string fileName)
        {
            return MindManagerExtensions.Contains(Extension(fileName)) ? DocType.MindManagerDocument : DocType.Other;
        }

        public static bool IsMindManagerDocType(this string url)
        {
            return url.GetFileType() == DocType.MindManagerDocument;
        }

        /// <summary>
        /// Programs, archives and shortcuts, which the pane cannot show.
        /// </summary>
        public static bool IsOpenExternalDocType(this string url)
        {
            return OpenExternalExtensions.Contains(Extension(url));
        }

        /// <summary>
        /// Office documents and the Office protocol addresses, which their own programs open.
        /// </summary>
        public static bool IsOfficeDocUrl(this string url)
        {
            string lower = (url ?? string.Empty).ToLowerInvariant();
            return OfficeSchemes.Any(s => lower.StartsWith(s)) || OfficeExtensions.Contains(Extension(lower));
        }
    }
}
