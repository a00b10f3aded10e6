// Stand-in for Aspose.Words (document library): a document as paragraphs of formatted runs,
// loaded from HTML and saved as RTF.
using System;
using System.IO;
using System.Text;
using Aspose.Words.Saving;

namespace Aspose.Words
{
    public enum LoadFormat
    {
        Auto,
        Html,
    }

    public class LoadOptions
    {
        public LoadFormat LoadFormat { get; set; } = LoadFormat.Auto;

        public Encoding Encoding { get; set; }
    }

    public partial class Document
    {
        /// <summary>
        /// Loads the document; HTML (LoadFormat.Html, or Auto on HTML content) is read here.
        /// </summary>
        public Document(Stream stream, LoadOptions loadOptions)
        {
            var buffer = new MemoryStream();
            stream.CopyTo(buffer);
            var encoding = loadOptions?.Encoding ?? Encoding.UTF8;
            var format = loadOptions?.LoadFormat ?? LoadFormat.Auto;
            if (format == LoadFormat.Auto && HtmlReader.LooksLikeHtml(buffer.ToArray(), encoding))
            {
                format = LoadFormat.Html;
            }
            switch (format)
            {
                case LoadFormat.Html:
                    Body = HtmlReader.Read(encoding.GetString(buffer.ToArray()));
                    break;
                default:
                    throw new NotSupportedException("The document's format cannot be read here.");
            }
        }

        internal Body Body { get; }

        public void Save(Stream stream, SaveOptions saveOptions)
        {
            switch (saveOptions)
            {
                case RtfSaveOptions rtf:
                    RtfWriter.Write(Body, stream, rtf);
                    break;
                default:
                    throw new NotSupportedException("The document cannot be saved in that format here.");
            }
        }
    }
}

namespace Aspose.Words.Saving
{
    public class SaveOptions
    {
    }

    public class RtfSaveOptions : SaveOptions
    {
        /// <summary>Leaves out what only keeps the file readable by old readers.</summary>
        public bool ExportCompactSize { get; set; }

        /// <summary>Also writes images in the older WMF form (there are no images here).</summary>
        public bool ExportImagesForOldReaders { get; set; } = true;
    }
}
