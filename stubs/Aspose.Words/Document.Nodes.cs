// Stand-in for Aspose.Words (document library): documents as node trees: new and empty, read from
// a .docx file, built by importing nodes, saved as HTML or RTF.
using System.IO;
using System.Text;
using Aspose.Words.Saving;

namespace Aspose.Words
{
    public partial class Document
    {
        /// <summary>
        /// A new document holds one empty paragraph.
        /// </summary>
        public Document()
        {
            FirstSection = new Section();
            FirstSection.Body.AppendChild(new Paragraph());
        }

        public Document(Stream stream)
            : this(stream, null)
        {
        }

        /// <summary>
        /// Reads a .docx file.
        /// </summary>
        public Document(string fileName)
        {
            FirstSection = DocxReader.Read(fileName);
        }

        /// <summary>
        /// The document's node tree; null for a document loaded from HTML.
        /// </summary>
        public Section FirstSection { get; }

        /// <summary>
        /// A copy of a node (of any document) that can be appended to this one.
        /// </summary>
        public Node ImportNode(Node srcNode, bool isImportChildren, ImportFormatMode importFormatMode) => srcNode.Clone();

        public void Save(Stream stream, SaveFormat saveFormat)
        {
            if (saveFormat == SaveFormat.Html)
            {
                var html = Encoding.UTF8.GetBytes(HtmlWriter.WriteDocument(FirstSection.Body, null));
                stream.Write(html, 0, html.Length);
            }
            else
            {
                RtfWriter.Write(Body ?? HtmlWriter.ToModel(FirstSection.Body), stream, new RtfSaveOptions());
            }
        }

        /// <summary>
        /// As HTML, the images go into files beside the file.
        /// </summary>
        public void Save(string fileName, SaveFormat saveFormat)
        {
            if (saveFormat == SaveFormat.Html)
            {
                File.WriteAllText(fileName, HtmlWriter.WriteDocument(FirstSection.Body, fileName), Encoding.UTF8);
            }
            else
            {
                using (var stream = File.Create(fileName))
                {
                    Save(stream, saveFormat);
                }
            }
        }
    }
}
