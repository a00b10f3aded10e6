/*
 * Wraps Aspose.Words document nodes in a small object model that can walk to siblings, parent and
 * children, remove a node, and render it as HTML or RTF. Navigation goes through CreateNode, which
 * picks a wrapper subclass from the concrete Aspose node type and passes on the shared
 * DocumentBuilder and the Logger, so every node reached from one wrapper shares them. Navigation
 * and removal catch exceptions, log them, and return null, false or the children collected so far
 * instead of throwing. Equality is based on the wrapped Aspose node, so separately created
 * wrappers for one node compare equal.
 */
using System;
using System.Linq;

using Aspose.Words;
using Aspose.Words.Tables;
using Aspose.Words.Drawing;
namespace Elnerex.MmWordAddIn.Data
{
    internal class BaseDocumentNode : IEquatable<BaseDocumentNode>
    {
        //--- Construction
        protected BaseDocumentNode(Node node, DocumentBuilder documentBuilder)
        {
            m_node = node;
            m_documentBuilder = documentBuilder;
        }


        //---Properties
        internal Elnerex.AddInLibrary.ILogger Logger { get; set; }
        public BaseDocumentNode PreviousSibling => GetPreviousSibling();
        public BaseDocumentNode NextSibling => GetNextSibling();
        public BaseDocumentNode Parent => GetParent();
        /// <summary>
        /// NodeType here is the add-in's own enum; the base wrapper reports Unknown.
        /// </summary>
        public virtual NodeType NodeType => NodeType.Unknown;


        //--- Methods
        protected internal Node GetNode()
        {
            return m_node;
        }

        protected BaseDocumentNode CreateNode(Node node)
        {
            BaseDocumentNode documentNode = null;

            // Each test matches one concrete Aspose class. Anything else, such as a section or
            // body, gets a plain BaseDocumentNode, so navigation can still pass through it.
            if (node is Aspose.Words.Tables.Table)
            {
                documentNode = new Table(node as Aspose.Words.Tables.Table, m_documentBuilder);
            }
            else if (node is Aspose.Words.Tables.Row)
            {
                documentNode = new Row(node as Aspose.Words.Tables.Row, m_documentBuilder);
            }
            else if (node is Aspose.Words.Tables.Cell)
            {
                documentNode = new Cell(node as Aspose.Words.Tables.Cell, m_documentBuilder);
            }
            else if (node is Aspose.Words.Paragraph)
            {
                documentNode = new Paragraph(node as Aspose.Words.Paragraph, m_documentBuilder);
            }
            else if (node is Aspose.Words.Drawing.Shape)
            {
                documentNode = new Shape(node as Aspose.Words.Drawing.Shape, m_documentBuilder);
            }
            else if (node is Aspose.Words.Run)
            {
                documentNode = new TextNode(node as Aspose.Words.Run, m_documentBuilder);
            }
            else
            {
                documentNode = new BaseDocumentNode(node, m_documentBuilder);
            }

            // Passing the Logger on keeps error logging working on nodes reached through
            // navigation.
            documentNode.Logger = Logger;

            return documentNode;
        }

        public string ToHtml()
        {
            // Renders only this node, through Aspose's Node.ToString with the HTML save format.
            return GetNode().ToString(Aspose.Words.SaveFormat.Html);
        }

        public string ToRtf()
        {
            var rtf = string.Empty;
            Node node = GetNode();
            Aspose.Words.Document newDocument = new Aspose.Words.Document();

            // A new Aspose document starts with one empty paragraph; removing it keeps a blank
            // paragraph from appearing before the imported node.
            newDocument.FirstSection.Body.FirstParagraph.Remove();

            // ImportNode deep-copies the node into the new document, so the removals below change
            // only the copy and never the source document.
            Node nodeToRtf = newDocument.ImportNode(node, true, ImportFormatMode.KeepSourceFormatting);
            CompositeNode composite = nodeToRtf as CompositeNode;
            bool hasSequences = false;

            // remove hidden text, private fields, and bookmarks, because of they break rtf conversion
            if (composite != null)
            {
                composite.GetChildNodes(Aspose.Words.NodeType.Run, true).Cast<Aspose.Words.Run>().ForEach(run => { if (run.Font.Hidden) { run.Remove(); } });

                // Remove private fields
                try { 
                    // The same pass records whether any SEQ field exists. An error while walking
                    // the fields is ignored, which can leave hasSequences false and some private
                    // fields in place.
                    composite.Range.Fields.ForEach(item => { if (item.Type == Aspose.Words.Fields.FieldType.FieldPrivate) { item.Remove(); } else if (item.Type == Aspose.Words.Fields.FieldType.FieldSequence) { hasSequences = true; } });
                } 
                catch { }

                // Remove bookmarks
                composite.Range.Bookmarks.ForEach(item => { try { item.Remove(); } catch { } });
            }

            newDocument.FirstSection.Body.AppendChild(nodeToRtf);

            // hasSequences can only become true when composite is non-null, so the shape query
            // below can use composite directly.
            if (hasSequences)
            {
                // With sequence fields and no image shapes, the document is saved to HTML in
                // memory and reloaded, and the RTF is then made from the reloaded document. If
                // that round trip throws, the document from before the round trip is used.
                if (!composite.GetChildNodes(Aspose.Words.NodeType.Shape, true).Cast<Aspose.Words.Drawing.Shape>().Any(shape => shape.IsImage))
                {
                    try
                    {
                        using (var saveStream = new System.IO.MemoryStream())
                        {
                            newDocument.Save(saveStream, SaveFormat.Html);
                            saveStream.Position = 0;

                            newDocument = new Aspose.Words.Document(saveStream);
                        }
                    }
                    catch
                    {
                    }
                }
            }

            using (var saveStream = new System.IO.MemoryStream())
            {
                newDocument.Save(saveStream, SaveFormat.Rtf);
                // Rewinding is required; without it ReadToEnd would start at the end of the stream
                // and return an empty string.
                saveStream.Position = 0;
                using (var reader = new System.IO.StreamReader(saveStream))
                {
                    rtf = reader.ReadToEnd();
                }
            }

            return rtf;
        }

        public bool Remove()
        {
            bool res = true;

            try
            {
                // Detaches the wrapped node from its Aspose parent, but the wrapper keeps its
                // reference. Returns false, after logging, when Aspose throws.
                GetNode().Remove();
            }
            catch (Exception e)
            {
                res = false;

                Logger?.LogException(e);
            }

            return res;
        }

        public System.Collections.Generic.IEnumerable<BaseDocumentNode> GetChildNodes(NodeType nodeType = NodeType.Any, bool isDeep = false)
        {
            System.Collections.Generic.List<BaseDocumentNode> res = new System.Collections.Generic.List<BaseDocumentNode>();

            try
            {
                // Example: GetChildNodes(NodeType.Text, true) maps to Aspose's Run and wraps every
                // run at any depth as a TextNode. A node that is not a CompositeNode, such as a
                // run, yields an empty list.
                Aspose.Words.NodeType asposeNodeType = ToAsposeNodeType(nodeType);

                if (m_node is CompositeNode composite)
                {
                    composite.GetChildNodes(asposeNodeType, isDeep).ForEach(node => res.Add(CreateNode(node)));
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
            }

            return res;
        }


        //--- Implementation
        private BaseDocumentNode GetPreviousSibling()
        {
            BaseDocumentNode documentNode = null;

            try
            {
                Node node = m_node.PreviousSibling;

                if (node != null)
                {
                    documentNode = CreateNode(node);
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
            }

            return documentNode;
        }

        private BaseDocumentNode GetNextSibling()
        {
            BaseDocumentNode documentNode = null;

            try
            {
                Node node = m_node.NextSibling;
                if (node != null)
                {
                    documentNode = CreateNode(node);
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
            }

            return documentNode;

        }

        private BaseDocumentNode GetParent()
        {
            BaseDocumentNode documentNode = null;

            try
            {
                // ParentNode is always a CompositeNode, so the result may be, for example, a Row
                // or Cell wrapper. A node with no parent yields null.
                CompositeNode composite = m_node.ParentNode;
                if (composite != null)
                {
                    documentNode = CreateNode(composite);
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
            }

            return documentNode;
        }

        private static Aspose.Words.NodeType ToAsposeNodeType(NodeType nodeType)
        {
            Aspose.Words.NodeType asposeNodeType = Aspose.Words.NodeType.Any;

            // Unknown and any unlisted value, Any included, map to Aspose's Any, which matches
            // every node type; Text maps to Run because Aspose keeps text in runs.
            switch (nodeType)
            {
                case NodeType.Unknown: asposeNodeType = Aspose.Words.NodeType.Any; break;
                case NodeType.Table: asposeNodeType = Aspose.Words.NodeType.Table; break;
                case NodeType.Row: asposeNodeType = Aspose.Words.NodeType.Row; break;
                case NodeType.Cell: asposeNodeType = Aspose.Words.NodeType.Cell; break;
                case NodeType.Paragraph: asposeNodeType = Aspose.Words.NodeType.Paragraph; break;
                case NodeType.Shape: asposeNodeType = Aspose.Words.NodeType.Shape; break;
                case NodeType.Text: asposeNodeType = Aspose.Words.NodeType.Run; break;
                default: break;
            }

            return asposeNodeType;
        }

        public bool Equals(BaseDocumentNode other)
        {
            // When other is null this compares null with this node, so the result is false
            // whenever this wrapper holds a node.
            return other?.GetNode() == GetNode();
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as BaseDocumentNode);
        }

        public override int GetHashCode()
        {
            // The hash comes from the wrapped node, matching Equals, so equal wrappers give equal
            // hashes.
            return GetNode().GetHashCode();
        }

        public static bool operator ==(BaseDocumentNode documentNode1, BaseDocumentNode documentNode2)
        {
            // Nulls are handled before Equals is called: two nulls are equal, one null is not, and
            // no method is called on a null reference.
            if(documentNode1 is null || documentNode2 is null)
            {
                return object.Equals(documentNode1, documentNode2);
            }

            return documentNode1.Equals(documentNode2);
        }

        public static bool operator !=(BaseDocumentNode documentNode1, BaseDocumentNode documentNode2)
        {
            if (documentNode1 is null || documentNode2 is null)
            {
                return !object.Equals(documentNode1, documentNode2);
            }

            return !documentNode1.Equals(documentNode2);
        }

        //--- Attributes
        protected Node m_node;
        /// <summary>
        /// The base class never uses this builder itself; it only hands it to every wrapper made by
        /// CreateNode.
        /// </summary>
        protected DocumentBuilder m_documentBuilder;
    }
}
