// Stand-in for Aspose.Words (document library): the node tree as HTML (blocks end with a new line;
// paragraphs with their left indent, list items, marks, links and bookmarks as anchors, tables,
// images as files beside the HTML file or inline data), and as the paragraph model the RTF writer
// reads.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Aspose.Words.Drawing;
using Aspose.Words.Fields;
using Aspose.Words.Tables;

namespace Aspose.Words
{
    /// <summary>
    /// Writes the node tree as bare HTML tags, and flattens it into the paragraph model for RTF.
    /// Only left indents, list items, bold, italic, underline, links, bookmark anchors, tables and
    /// images reach the HTML, and style names are dropped. ToModel turns each table row into one
    /// paragraph, while Aspose.Words keeps tables in RTF.
    /// </summary>
    internal class HtmlWriter
    {
        private readonly StringBuilder m_html = new StringBuilder();
        private readonly string m_fileName;
        private int m_imageCount;

        private HtmlWriter(string fileName)
        {
            m_fileName = fileName;
        }

        /// <summary>
        /// With a file name, images are written as files beside it (name.001.png, ...); without,
        /// they are inlined as data URIs.
        /// </summary>
        internal static string Write(Node node, string fileName)
        {
            var writer = new HtmlWriter(fileName);
            writer.WriteNode(node);
            return writer.m_html.ToString();
        }

        internal static string WriteDocument(Story body, string fileName) =>
            "<html><head><meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\" /></head><body>"
            + Write(body, fileName) + "</body></html>";

        private void WriteNode(Node node)
        {
            switch (node)
            {
                case Paragraph paragraph:
                    var indent = paragraph.ParagraphFormat.LeftIndent > 0 ? $" style=\"margin-left:{paragraph.ParagraphFormat.LeftIndent}pt\"" : string.Empty;
                    var tag = paragraph.ListFormat.IsListItem ? "li" : "p";
                    m_html.Append($"<{tag}{indent}>");
                    WriteChildren(paragraph);
                    m_html.Append($"</{tag}>\n");
                    break;
                case Run run when !run.Font.Hidden:
                    var text = WebUtility.HtmlEncode(run.Text).Replace("\v", "<br />");
                    text = run.Font.Bold ? $"<b>{text}</b>" : text;
                    text = run.Font.Italic ? $"<i>{text}</i>" : text;
                    m_html.Append(run.Font.Underline ? $"<u>{text}</u>" : text);
                    break;
                case FieldHyperlink link:
                    var href = (link.Address ?? string.Empty) + (string.IsNullOrEmpty(link.SubAddress) ? string.Empty : "#" + link.SubAddress);
                    var target = string.IsNullOrEmpty(link.Target) ? string.Empty : $" target=\"{WebUtility.HtmlEncode(link.Target)}\"";
                    m_html.Append($"<a href=\"{WebUtility.HtmlEncode(href)}\"{target}>");
                    WriteChildren(link);
                    m_html.Append("</a>");
                    break;
                case Bookmark bookmark:
                    m_html.Append($"<a name=\"{WebUtility.HtmlEncode(bookmark.Name)}\"></a>");
                    break;
                case Shape shape when shape.HasImage:
                    m_html.Append($"<img src=\"{ImageSource(shape.ImageData)}\" />");
                    break;
                case Table table:
                    m_html.Append(table.LeftIndent > 0 ? $"<table border=\"1\" style=\"margin-left:{table.LeftIndent}pt\">" : "<table border=\"1\">");
                    WriteChildren(table);
                    m_html.Append("</table>\n");
                    break;
                case Row row:
                    m_html.Append("<tr>");
                    WriteChildren(row);
                    m_html.Append("</tr>\n");
                    break;
                case Cell cell:
                    m_html.Append("<td>");
                    WriteChildren(cell);
                    m_html.Append("</td>");
                    break;
                case CompositeNode composite:
                    WriteChildren(composite);
                    break;
            }
        }

        /// <summary>
        /// Runs of list items stand in one list.
        /// </summary>
        private void WriteChildren(CompositeNode composite)
        {
            var inList = false;
            foreach (var child in composite.m_children)
            {
                var isItem = (child as Paragraph)?.ListFormat.IsListItem == true;
                if (isItem != inList)
                {
                    // Every list opens as a bulleted ul, whatever its numbering, and list levels
                    // are not nested, while Aspose.Words keeps numbered lists and their levels.
                    m_html.Append(isItem ? "<ul>" : "</ul>");
                    inList = isItem;
                }
                WriteNode(child);
            }
            if (inList)
            {
                m_html.Append("</ul>");
            }
        }

        private string ImageSource(ImageData image)
        {
            if (m_fileName == null)
            {
                return $"data:image/{image.Extension};base64,{Convert.ToBase64String(image.ImageBytes)}";
            }
            var name = $"{Path.GetFileNameWithoutExtension(m_fileName)}.{++m_imageCount:000}.{image.Extension}";
            File.WriteAllBytes(Path.Combine(Path.GetDirectoryName(m_fileName), name), image.ImageBytes);
            return WebUtility.HtmlEncode(name);
        }

        /// <summary>
        /// The paragraph model of the RTF writer: a table row becomes one paragraph with its cells
        /// apart by tabs; hidden runs are left out.
        /// </summary>
        internal static Body ToModel(Story story)
        {
            var body = new Body();
            foreach (var node in story.GetChildNodes(NodeType.Paragraph, true).Cast<Paragraph>())
            {
                var cell = node.ParentNode as Cell;
                var rowParagraph = cell != null && cell.ParentNode.m_children.IndexOf(cell) > 0 && cell.FirstChild == node;
                var paragraph = rowParagraph ? body.Paragraphs.Last() : new ParagraphModel
                {
                    ListLevel = node.ListFormat.IsListItem ? node.ListFormat.ListLevelNumber + 1 : 0
                };
                if (rowParagraph)
                {
                    paragraph.Runs.Add(new RunModel { Text = "\t" });
                }
                else
                {
                    body.Paragraphs.Add(paragraph);
                }
                foreach (var run in node.GetChildNodes(NodeType.Run, true).Cast<Run>().Where(run => !run.Font.Hidden))
                {
                    var link = run.ParentNode as FieldHyperlink;
                    var lines = run.Text.Split('\v');
                    for (var i = 0; i < lines.Length; i++)
                    {
                        if (i > 0) paragraph.Runs.Add(new RunModel { LineBreak = true });
                        paragraph.Runs.Add(new RunModel
                        {
                            Text = lines[i],
                            Bold = run.Font.Bold,
                            Italic = run.Font.Italic,
                            Underline = run.Font.Underline,
                            Hyperlink = link == null ? null : link.Address + (string.IsNullOrEmpty(link.SubAddress) ? string.Empty : "#" + link.SubAddress)
                        });
                    }
                }
            }
            return body;
        }
    }
}
