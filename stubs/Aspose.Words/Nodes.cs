// Stand-in for Aspose.Words (document library): the node tree of a document (section body,
// paragraphs, runs, tables, images, fields, bookmarks) that .docx files are read into and HTML and
// RTF are written from. Nodes hold resolved content (link addresses, image bytes), so a copy
// imported into another document needs nothing of its source.
using System.Collections.Generic;
using System.Linq;

namespace Aspose.Words
{
    public enum NodeType
    {
        Any,
        Body,
        Paragraph,
        Run,
        Table,
        Row,
        Cell,
        Shape,
        FieldStart,
        BookmarkStart,
    }

    public enum ImportFormatMode
    {
        UseDestinationStyles,
        KeepSourceFormatting,
    }

    public enum SaveFormat
    {
        Html,
        Rtf,
    }

    public abstract class Node
    {
        internal CompositeNode m_parent;

        public abstract NodeType NodeType { get; }

        public CompositeNode ParentNode => m_parent;

        public Node PreviousSibling => Sibling(-1);

        public Node NextSibling => Sibling(1);

        public Range Range => new Range(this);

        /// <summary>
        /// Takes the node (with its children) out of its parent.
        /// </summary>
        public void Remove()
        {
            m_parent?.m_children.Remove(this);
            m_parent = null;
        }

        /// <summary>
        /// The node's text: paragraphs end with \r, line breaks are \v.
        /// </summary>
        public virtual string GetText() => string.Empty;

        public string ToString(SaveFormat saveFormat) =>
            saveFormat == SaveFormat.Html ? HtmlWriter.Write(this, null) : GetText();

        /// <summary>
        /// A deep copy without a parent.
        /// </summary>
        internal abstract Node Clone();

        private Node Sibling(int offset)
        {
            if (m_parent == null)
            {
                return null;
            }
            var index = m_parent.m_children.IndexOf(this) + offset;
            return index >= 0 && index < m_parent.m_children.Count ? m_parent.m_children[index] : null;
        }
    }

    public abstract class CompositeNode : Node
    {
        internal readonly List<Node> m_children = new List<Node>();

        public Node FirstChild => m_children.FirstOrDefault();

        /// <summary>
        /// The children (or, deep, all descendants in document order) of the type; a copy, so nodes
        /// may be removed while it is walked.
        /// </summary>
        public IEnumerable<Node> GetChildNodes(NodeType nodeType, bool isDeep)
        {
            var nodes = isDeep ? Descendants() : m_children;
            return nodes.Where(node => nodeType == NodeType.Any || node.NodeType == nodeType).ToList();
        }

        public Node AppendChild(Node newChild)
        {
            newChild.Remove();
            newChild.m_parent = this;
            m_children.Add(newChild);
            return newChild;
        }

        public override string GetText() => string.Concat(m_children.Select(child => child.GetText()));

        internal T CloneChildren<T>(T copy) where T : CompositeNode
        {
            m_children.ForEach(child => copy.AppendChild(child.Clone()));
            return copy;
        }

        private IEnumerable<Node> Descendants()
        {
            foreach (var child in m_children)
            {
                yield return child;
                if (child is CompositeNode composite)
                {
                    foreach (var descendant in composite.Descendants())
                    {
                        yield return descendant;
                    }
                }
            }
        }
    }

    /// <summary>
    /// The fields and bookmarks within a node.
    /// </summary>
    public class Range
    {
        private readonly Node m_node;

        internal Range(Node node)
        {
            m_node = node;
        }

        public string Text => m_node.GetText();

        public IEnumerable<Fields.Field> Fields => Within<Fields.Field>(NodeType.FieldStart);

        public IEnumerable<Bookmark> Bookmarks => Within<Bookmark>(NodeType.BookmarkStart);

        private IEnumerable<T> Within<T>(NodeType nodeType) where T : Node
        {
            var self = m_node.NodeType == nodeType ? new[] { (T)m_node } : new T[0];
            var inner = (m_node as CompositeNode)?.GetChildNodes(nodeType, true).Cast<T>() ?? Enumerable.Empty<T>();
            return self.Concat(inner).ToList();
        }
    }

    /// <summary>
    /// The main text of a section.
    /// </summary>
    public class Story : CompositeNode
    {
        public override NodeType NodeType => NodeType.Body;

        public Paragraph FirstParagraph => m_children.OfType<Paragraph>().FirstOrDefault();

        internal override Node Clone() => CloneChildren(new Story());
    }

    public class Section
    {
        public Story Body { get; } = new Story();
    }

    public class ParagraphFormat
    {
        /// <summary>
        /// In points.
        /// </summary>
        public double LeftIndent { get; set; }

        public string StyleName { get; set; } = "Normal";
    }

    public class ListFormat
    {
        public bool IsListItem { get; set; }

        /// <summary>
        /// 0 for the outermost level.
        /// </summary>
        public int ListLevelNumber { get; set; }
    }

    public class Paragraph : CompositeNode
    {
        public override NodeType NodeType => NodeType.Paragraph;

        public ParagraphFormat ParagraphFormat { get; private set; } = new ParagraphFormat();

        public ListFormat ListFormat { get; private set; } = new ListFormat();

        public override string GetText() => base.GetText() + "\r";

        internal override Node Clone()
        {
            var copy = new Paragraph
            {
                ParagraphFormat = new ParagraphFormat { LeftIndent = ParagraphFormat.LeftIndent, StyleName = ParagraphFormat.StyleName },
                ListFormat = new ListFormat { IsListItem = ListFormat.IsListItem, ListLevelNumber = ListFormat.ListLevelNumber }
            };
            return CloneChildren(copy);
        }
    }

    public class Font
    {
        public bool Hidden { get; set; }

        public bool Bold { get; set; }

        public bool Italic { get; set; }

        public bool Underline { get; set; }

        internal Font Copy() => (Font)MemberwiseClone();
    }

    public class Run : Node
    {
        public Run(string text)
        {
            Text = text;
        }

        public override NodeType NodeType => NodeType.Run;

        public string Text { get; set; }

        public Font Font { get; private set; } = new Font();

        public override string GetText() => Text;

        internal override Node Clone() => new Run(Text) { Font = Font.Copy() };
    }

    public class Bookmark : Node
    {
        public Bookmark(string name)
        {
            Name = name;
        }

        public override NodeType NodeType => NodeType.BookmarkStart;

        public string Name { get; }

        internal override Node Clone() => new Bookmark(Name);
    }

    /// <summary>
    /// Only stored by callers; documents are built through the nodes.
    /// </summary>
    public class DocumentBuilder
    {
        public DocumentBuilder(Document document)
        {
            Document = document;
        }

        public Document Document { get; }
    }
}

namespace Aspose.Words.Tables
{
    public class Table : CompositeNode
    {
        public override NodeType NodeType => NodeType.Table;

        /// <summary>
        /// In points.
        /// </summary>
        public double LeftIndent { get; set; }

        internal override Node Clone() => CloneChildren(new Table { LeftIndent = LeftIndent });
    }

    public class Row : CompositeNode
    {
        public override NodeType NodeType => NodeType.Row;

        internal override Node Clone() => CloneChildren(new Row());
    }

    public class Cell : CompositeNode
    {
        public override NodeType NodeType => NodeType.Cell;

        internal override Node Clone() => CloneChildren(new Cell());
    }
}

namespace Aspose.Words.Drawing
{
    public class ImageData
    {
        public byte[] ImageBytes { get; set; }

        /// <summary>
        /// The file extension of the image's format, e.g. "png".
        /// </summary>
        internal string Extension { get; set; } = "png";
    }

    public class Shape : CompositeNode
    {
        public override NodeType NodeType => NodeType.Shape;

        public ImageData ImageData { get; private set; } = new ImageData();

        public bool HasImage => ImageData.ImageBytes != null && ImageData.ImageBytes.Length > 0;

        public bool IsImage => HasImage;

        internal override Node Clone() =>
            CloneChildren(new Shape { ImageData = new ImageData { ImageBytes = ImageData.ImageBytes, Extension = ImageData.Extension } });
    }
}

namespace Aspose.Words.Fields
{
    public enum FieldType
    {
        FieldNone,
        FieldHyperlink,
        FieldPrivate,
        FieldSequence,
    }

    /// <summary>
    /// A field: its code and, as children, the runs of its result.
    /// </summary>
    public class Field : CompositeNode
    {
        public Field(string fieldCode)
        {
            m_code = fieldCode ?? string.Empty;
        }

        private readonly string m_code;

        public override NodeType NodeType => NodeType.FieldStart;

        public FieldType Type
        {
            get
            {
                switch (m_code.Trim().Split(' ')[0].ToUpperInvariant())
                {
                    case "HYPERLINK": return FieldType.FieldHyperlink;
                    case "PRIVATE": return FieldType.FieldPrivate;
                    case "SEQ": return FieldType.FieldSequence;
                    default: return FieldType.FieldNone;
                }
            }
        }

        public string DisplayResult => base.GetText();

        public string GetFieldCode() => m_code;

        /// <summary>
        /// Replaces the field with its result.
        /// </summary>
        public void Unlink()
        {
            var parent = m_parent;
            var index = parent.m_children.IndexOf(this);
            Remove();
            foreach (var child in m_children.ToList())
            {
                child.m_parent = parent;
                parent.m_children.Insert(index++, child);
            }
            m_children.Clear();
        }

        internal override Node Clone() => CloneChildren(new Field(m_code));
    }

    public class FieldHyperlink : Field
    {
        public FieldHyperlink(string address, string subAddress, string target)
            : base("HYPERLINK")
        {
            Address = address;
            SubAddress = subAddress;
            Target = target;
        }

        public string Address { get; set; }

        /// <summary>
        /// The bookmark within the target (or this document) the link goes to.
        /// </summary>
        public string SubAddress { get; set; }

        /// <summary>
        /// The frame the link opens in.
        /// </summary>
        public string Target { get; set; }

        internal override Node Clone() => CloneChildren(new FieldHyperlink(Address, SubAddress, Target));
    }
}
