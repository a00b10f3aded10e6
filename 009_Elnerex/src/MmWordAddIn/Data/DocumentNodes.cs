/*
 * Thin wrappers over Aspose.Words nodes that give import and export code a narrow view of a Word
 * document. Paragraphs expose style, indent, list level, bookmarks, text and fields; tables expose
 * their paragraphs; shapes their image bytes; runs their font and text. Each wrapper keeps the
 * Aspose node it was made from together with the document builder. DocumentRoot is how the reader
 * turns raw nodes into wrappers. Field and FieldHyperlink wrap the fields in a paragraph's range.
 * Every setter writes straight into the document.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Elnerex.MmWordAddIn.Data
{
    /// <summary>
    /// The kinds of document nodes the add-in tells apart; Text stands for a run of text.
    /// </summary>
    internal enum NodeType
    {
        Unknown,
        Any,
        Table,
        Row,
        Cell,
        Paragraph,
        Shape,
        Text
    }

    /// <summary>
    /// GetFields maps Hyperlink to Word hyperlink fields and the other value, Private, to PRIVATE
    /// fields.
    /// </summary>
    internal enum FieldType
    {
        Hyperlink,
        Private
    }

    /// <summary>
    /// The body of a document, through which the reader wraps the document's nodes.
    /// </summary>
    internal class DocumentRoot : BaseDocumentNode
    {
        internal DocumentRoot(Aspose.Words.Story body, Aspose.Words.DocumentBuilder documentBuilder)
            : base(body, documentBuilder)
        {
        }

        /// <summary>
        /// Makes the base's CreateNode reachable, so the reader can turn any raw node of the body
        /// into its wrapper.
        /// </summary>
        internal BaseDocumentNode Wrap(Aspose.Words.Node node) => CreateNode(node);
    }

    internal class Paragraph : BaseDocumentNode
    {
        internal Paragraph(Aspose.Words.Paragraph paragraph, Aspose.Words.DocumentBuilder documentBuilder)
            : base(paragraph, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Paragraph;

        /// <summary>
        /// Read from and written to the document's paragraph format, in points.
        /// </summary>
        internal double LeftIndent
        {
            get => AsposeParagraph.ParagraphFormat.LeftIndent;
            set => AsposeParagraph.ParagraphFormat.LeftIndent = value;
        }

        /// <summary>
        /// Import code matches this name against "Title", "Heading N" and the "Mm" prefix of the
        /// add-in's own styles.
        /// </summary>
        internal string StyleName => AsposeParagraph.ParagraphFormat.StyleName;

        /// <summary>
        /// -1 outside lists, else 0 for the outermost level.
        /// </summary>
        internal int ListLevel => AsposeParagraph.ListFormat.IsListItem ? AsposeParagraph.ListFormat.ListLevelNumber : -1;

        /// <summary>
        /// The names of the bookmarks that start in the paragraph.
        /// </summary>
        internal IEnumerable<string> Bookmarks => m_node.Range.Bookmarks.Select(bookmark => bookmark.Name).ToList();

        internal IEnumerable<TextNode> TextNodes => GetChildNodes(NodeType.Text, true).Cast<TextNode>();

        /// <summary>
        /// The text of the runs (with or without the hidden ones); line breaks become new lines.
        /// </summary>
        internal string GetText(bool includeHidden)
        {
            // Runs "Plan", hidden "X" and "\vB" give "Plan\nB", or "PlanX\nB" with hidden runs
            // included. '\v' is Word's line break inside run text.
            return string.Concat(TextNodes.Where(node => includeHidden || !node.Font.Hidden).Select(node => node.Text)).Replace('\v', '\n');
        }

        internal IEnumerable<Field> GetFields(FieldType fieldType)
        {
            // Any value other than Hyperlink selects PRIVATE fields.
            var asposeType = fieldType == FieldType.Hyperlink ? Aspose.Words.Fields.FieldType.FieldHyperlink : Aspose.Words.Fields.FieldType.FieldPrivate;

            // Hyperlink fields come as FieldHyperlink so link parts can be read; the others come
            // as plain Field. ToList fixes the list at call time.
            return m_node.Range.Fields.Where(field => field.Type == asposeType).
                Select(field => field is Aspose.Words.Fields.FieldHyperlink link ? new FieldHyperlink(link) : new Field(field)).ToList();
        }

        private Aspose.Words.Paragraph AsposeParagraph => (Aspose.Words.Paragraph)m_node;
    }

    internal class Table : BaseDocumentNode
    {
        internal Table(Aspose.Words.Tables.Table table, Aspose.Words.DocumentBuilder documentBuilder)
            : base(table, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Table;

        /// <summary>
        /// The table's indent from the left margin in points, read and written on the document's
        /// table.
        /// </summary>
        internal double LeftIndent
        {
            get => ((Aspose.Words.Tables.Table)m_node).LeftIndent;
            set => ((Aspose.Words.Tables.Table)m_node).LeftIndent = value;
        }

        /// <summary>
        /// A deep search, so paragraphs in tables nested inside cells are included too.
        /// </summary>
        internal IEnumerable<Paragraph> Paragraphs => GetChildNodes(NodeType.Paragraph, true).Cast<Paragraph>();
    }

    internal class Row : BaseDocumentNode
    {
        internal Row(Aspose.Words.Tables.Row row, Aspose.Words.DocumentBuilder documentBuilder)
            : base(row, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Row;
    }

    internal class Cell : BaseDocumentNode
    {
        internal Cell(Aspose.Words.Tables.Cell cell, Aspose.Words.DocumentBuilder documentBuilder)
            : base(cell, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Cell;
    }

    internal class Shape : BaseDocumentNode
    {
        internal Shape(Aspose.Words.Drawing.Shape shape, Aspose.Words.DocumentBuilder documentBuilder)
            : base(shape, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Shape;

        internal bool HasImage => ((Aspose.Words.Drawing.Shape)m_node).HasImage;

        /// <summary>
        /// The image's bytes; the caller disposes the stream.
        /// </summary>
        internal Stream GetStream() => new MemoryStream(((Aspose.Words.Drawing.Shape)m_node).ImageData.ImageBytes);
    }

    internal class TextNode : BaseDocumentNode
    {
        internal TextNode(Aspose.Words.Run run, Aspose.Words.DocumentBuilder documentBuilder)
            : base(run, documentBuilder)
        {
        }

        public override NodeType NodeType => NodeType.Text;

        /// <summary>
        /// ImportUtils and GetText use Font.Hidden to leave hidden runs out of the text.
        /// </summary>
        internal Aspose.Words.Font Font => ((Aspose.Words.Run)m_node).Font;

        /// <summary>
        /// May hold '\v' for a line break; Paragraph.GetText turns it into '\n'.
        /// </summary>
        internal string Text => ((Aspose.Words.Run)m_node).Text;
    }

    /// <summary>
    /// A field of a paragraph, with its code (e.g. "PRIVATE {...}").
    /// </summary>
    internal class Field
    {
        internal Field(Aspose.Words.Fields.Field field)
        {
            m_field = field;
        }

        /// <summary>
        /// Read from the document on each call. ReadExportInfo strips the leading PRIVATE keyword
        /// from it and parses the rest as JSON.
        /// </summary>
        internal string Code => m_field.GetFieldCode();

        protected readonly Aspose.Words.Fields.Field m_field;
    }

    internal class FieldHyperlink : Field
    {
        internal FieldHyperlink(Aspose.Words.Fields.FieldHyperlink field)
            : base(field)
        {
        }

        internal string Address => Link.Address;

        /// <summary>
        /// The place inside the target, such as a bookmark name. Setting it rewrites the field in
        /// the document.
        /// </summary>
        internal string SubAddress
        {
            get => Link.SubAddress;
            set => Link.SubAddress = value;
        }

        internal string Target => Link.Target;

        /// <summary>
        /// The text the link shows in the document; Unlink keeps this text.
        /// </summary>
        internal string DisplayResult => Link.DisplayResult;

        /// <summary>
        /// Keeps the link's text and drops the link.
        /// </summary>
        internal void Unlink() => Link.Unlink();

        private Aspose.Words.Fields.FieldHyperlink Link => (Aspose.Words.Fields.FieldHyperlink)m_field;
    }
}
