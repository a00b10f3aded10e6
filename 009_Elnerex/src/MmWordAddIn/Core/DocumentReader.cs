/*
 * Reads the first section's body of an Aspose.Words document as the add-in's node wrappers, and
 * builds new documents from copies of chosen nodes. CreateDocumentFromNodes hands back a DocWriter
 * that carries the reader's logger. That writer can save the copy as HTML or RTF, or give a new
 * DocumentReader over the same copied document so its nodes can be read back. Other sections of a
 * document are never read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.Core
{
    internal enum SaveFormat
    {
        Html,
        Rtf
    }

    internal interface IDocReader : IDisposable
    {
        /// <summary>
        /// Every paragraph in document order, those in tables included.
        /// </summary>
        IEnumerable<Paragraph> AllParagraphs { get; }
        IEnumerable<Paragraph> TopLevelParagraphs { get; }
        IEnumerable<Table> TopLevelTables { get; }

        /// <summary>
        /// A new document of copies of the nodes; count tells how many were taken in.
        /// </summary>
        IDocWriter CreateDocumentFromNodes(List<BaseDocumentNode> nodes, bool useDestinationStyles, out int count);
    }

    internal interface IDocWriter
    {
        IDocReader GetDocumentReader();
        bool Save(string filePath, SaveFormat saveFormat);
    }

    /// <summary>
    /// Reads a Word document (.docx); the nodes it hands out wrap the document's own nodes.
    /// </summary>
    internal class DocumentReader : IDocReader
    {
        internal DocumentReader(string filePath)
            : this(new Aspose.Words.Document(filePath))
        {
        }

        internal DocumentReader(Aspose.Words.Document document)
        {
            m_document = document;
            // One builder per reader. Wrap hands it to every node it wraps, so all nodes from this
            // reader share it.
            m_documentBuilder = new Aspose.Words.DocumentBuilder(document);
        }

        internal Elnerex.AddInLibrary.ILogger Logger { get; set; }

        /// <summary>
        /// The deep search takes paragraphs inside table cells too. The two properties below take
        /// only the body's direct children, so a paragraph in a table is in AllParagraphs but not
        /// in TopLevelParagraphs.
        /// </summary>
        public IEnumerable<Paragraph> AllParagraphs => Wrap<Paragraph>(Body.GetChildNodes(Aspose.Words.NodeType.Paragraph, true));

        public IEnumerable<Paragraph> TopLevelParagraphs => Wrap<Paragraph>(Body.GetChildNodes(Aspose.Words.NodeType.Paragraph, false));

        public IEnumerable<Table> TopLevelTables => Wrap<Table>(Body.GetChildNodes(Aspose.Words.NodeType.Table, false));

        public IDocWriter CreateDocumentFromNodes(List<BaseDocumentNode> nodes, bool useDestinationStyles, out int count)
        {
            count = 0;
            var document = new Aspose.Words.Document();
            // A new Aspose document starts with one empty paragraph. Removing it keeps the copied
            // nodes from being preceded by a blank line.
            document.FirstSection.Body.FirstParagraph.Remove();
            // With UseDestinationStyles, a copied style whose name exists in the new document
            // takes that document's definition. KeepSourceFormatting keeps the source's look.
            var importFormatMode = useDestinationStyles ? Aspose.Words.ImportFormatMode.UseDestinationStyles : Aspose.Words.ImportFormatMode.KeepSourceFormatting;
            foreach (var node in nodes)
            {
                // A deep import copies the node with all its children into the new document and
                // leaves the source document unchanged.
                document.FirstSection.Body.AppendChild(document.ImportNode(node.GetNode(), true, importFormatMode));
                ++count;
            }
            // The writer gets the same logger, so its save failures are logged where the reader's
            // are.
            return new DocWriter(document) { Logger = Logger };
        }

        public void Dispose()
        {
            // Only drops the reference. Any later read throws, because Body then dereferences
            // null.
            m_document = null;
        }

        private Aspose.Words.Story Body => m_document.FirstSection.Body;

        private IEnumerable<T> Wrap<T>(IEnumerable<Aspose.Words.Node> nodes) where T : BaseDocumentNode
        {
            var root = new Data.DocumentRoot(Body, m_documentBuilder) { Logger = Logger };
            // A fresh root per call. ToList wraps every node at once, so the list handed out keeps
            // the nodes found at call time.
            return nodes.Select(node => (T)root.Wrap(node)).ToList();
        }

        private Aspose.Words.Document m_document;
        private readonly Aspose.Words.DocumentBuilder m_documentBuilder;
    }

    internal class DocWriter : IDocWriter
    {
        internal DocWriter(Aspose.Words.Document document)
        {
            m_document = document;
        }

        internal Elnerex.AddInLibrary.ILogger Logger { get; set; }

        /// <summary>
        /// A new reader over this same document, not a copy, with a builder of its own.
        /// </summary>
        public IDocReader GetDocumentReader() => new DocumentReader(m_document) { Logger = Logger };

        public bool Save(string filePath, SaveFormat saveFormat)
        {
            try
            {
                // Html saves as HTML and the only other value, Rtf, saves as RTF.
                m_document.Save(filePath, saveFormat == SaveFormat.Html ? Aspose.Words.SaveFormat.Html : Aspose.Words.SaveFormat.Rtf);
                return true;
            }
            catch (Exception e)
            {
                // A failed save is logged when a logger is set and reported as false instead of
                // thrown.
                Logger?.LogException(e);
                return false;
            }
        }

        private readonly Aspose.Words.Document m_document;
    }
}
