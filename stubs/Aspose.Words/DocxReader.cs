// Stand-in for Aspose.Words (document library): a .docx file (through DocumentFormat.OpenXml) into
// the node tree: paragraphs with their style name, left indent and list level; runs with their
// hidden/bold/italic/underline marks; tables; inline images; hyperlinks and simple fields; bookmarks.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    /// <summary>
    /// Walks the body of a .docx package and appends nodes to one section's story: paragraphs,
    /// tables and the content of block content controls, and inline only runs, hyperlinks, simple
    /// fields, bookmark starts and images; every other element is skipped. Aspose.Words reads the
    /// whole file, with all its sections, headers and footers, and the end of a bookmark as well as
    /// its start.
    /// </summary>
    internal class DocxReader
    {
        private readonly MainDocumentPart m_part;
        private readonly Dictionary<string, string> m_styleNames;

        private DocxReader(MainDocumentPart part)
        {
            m_part = part;
            m_styleNames = part.StyleDefinitionsPart?.Styles?.Elements<W.Style>()
                .Where(style => style.StyleId != null && style.StyleName?.Val != null)
                .ToDictionary(style => style.StyleId.Value, style => style.StyleName.Val.Value) ?? new Dictionary<string, string>();
        }

        internal static Section Read(string fileName)
        {
            using (var package = WordprocessingDocument.Open(fileName, false))
            {
                var section = new Section();
                new DocxReader(package.MainDocumentPart).ReadBlocks(package.MainDocumentPart.Document.Body, section.Body);
                return section;
            }
        }

        private void ReadBlocks(OpenXmlElement source, CompositeNode target)
        {
            foreach (var element in source.ChildElements)
            {
                switch (element)
                {
                    case W.Paragraph paragraph:
                        target.AppendChild(ReadParagraph(paragraph));
                        break;
                    case W.Table table:
                        var tableNode = new Tables.Table { LeftIndent = (table.GetFirstChild<W.TableProperties>()?.TableIndentation?.Width?.Value ?? 0) / 20.0 };
                        foreach (var row in table.Elements<W.TableRow>())
                        {
                            var rowNode = (CompositeNode)tableNode.AppendChild(new Tables.Row());
                            foreach (var cell in row.Elements<W.TableCell>())
                            {
                                ReadBlocks(cell, (CompositeNode)rowNode.AppendChild(new Tables.Cell()));
                            }
                        }
                        target.AppendChild(tableNode);
                        break;
                    case W.SdtBlock block:
                        ReadBlocks(block.SdtContentBlock ?? (OpenXmlElement)block, target);
                        break;
                }
            }
        }

        private Paragraph ReadParagraph(W.Paragraph source)
        {
            var properties = source.ParagraphProperties;
            var paragraph = new Paragraph();
            var styleId = properties?.ParagraphStyleId?.Val?.Value;
            if (styleId != null)
            {
                paragraph.ParagraphFormat.StyleName = m_styleNames.TryGetValue(styleId, out var name) ? name : styleId;
            }
            var left = properties?.Indentation?.Left?.Value ?? properties?.Indentation?.Start?.Value;
            paragraph.ParagraphFormat.LeftIndent = double.TryParse(left, out var twips) ? twips / 20 : 0;
            var numbering = properties?.NumberingProperties;
            paragraph.ListFormat.IsListItem = numbering?.NumberingId != null && numbering.NumberingId.Val != 0;
            paragraph.ListFormat.ListLevelNumber = numbering?.NumberingLevelReference?.Val ?? 0;
            ReadInlines(source, paragraph);
            return paragraph;
        }

        private void ReadInlines(OpenXmlElement source, CompositeNode target)
        {
            foreach (var element in source.ChildElements)
            {
                switch (element)
                {
                    case W.Run run:
                        ReadRun(run, target);
                        break;
                    // A hyperlink becomes one node that holds its runs, while Aspose.Words stores
                    // a field as start, separator and end nodes beside the runs of its result.
                    case W.Hyperlink hyperlink:
                        var address = hyperlink.Id?.Value == null ? null
                            : m_part.HyperlinkRelationships.FirstOrDefault(relation => relation.Id == hyperlink.Id.Value)?.Uri.OriginalString;
                        var link = new Fields.FieldHyperlink(address, hyperlink.Anchor?.Value, hyperlink.TargetFrame?.Value);
                        ReadInlines(hyperlink, link);
                        target.AppendChild(link);
                        break;
                    case W.SimpleField field:
                        var fieldNode = new Fields.Field(field.Instruction?.Value);
                        ReadInlines(field, fieldNode);
                        target.AppendChild(fieldNode);
                        break;
                    case W.BookmarkStart bookmark:
                        target.AppendChild(new Bookmark(bookmark.Name?.Value ?? string.Empty));
                        break;
                    case W.SdtRun sdt:
                        ReadInlines(sdt.SdtContentRun ?? (OpenXmlElement)sdt, target);
                        break;
                }
            }
        }

        /// <summary>
        /// Text, tabs and breaks become one Run with the run's marks; each image becomes a Shape.
        /// </summary>
        private void ReadRun(W.Run source, CompositeNode target)
        {
            var properties = source.RunProperties;
            var text = new System.Text.StringBuilder();
            void flush()
            {
                if (text.Length > 0)
                {
                    var run = new Run(text.ToString());
                    run.Font.Hidden = properties?.Vanish != null && (properties.Vanish.Val?.Value ?? true);
                    run.Font.Bold = properties?.Bold != null && (properties.Bold.Val?.Value ?? true);
                    run.Font.Italic = properties?.Italic != null && (properties.Italic.Val?.Value ?? true);
                    run.Font.Underline = properties?.Underline?.Val != null && properties.Underline.Val.Value != W.UnderlineValues.None;
                    target.AppendChild(run);
                    text.Clear();
                }
            }
            foreach (var element in source.ChildElements)
            {
                switch (element)
                {
                    case W.Text t:
                        text.Append(t.Text);
                        break;
                    case W.TabChar _:
                        text.Append('\t');
                        break;
                    // Every break, a page break too, becomes \v here, while Aspose.Words gives a
                    // page break as \f.
                    case W.Break _:
                    case W.CarriageReturn _:
                        text.Append('\v');
                        break;
                    case W.Drawing drawing:
                        flush();
                        var embed = drawing.Descendants<DocumentFormat.OpenXml.Drawing.Blip>().FirstOrDefault()?.Embed?.Value;
                        var shape = new Drawing.Shape();
                        if (embed != null && m_part.GetPartById(embed) is ImagePart image)
                        {
                            using (var stream = image.GetStream())
                            using (var bytes = new MemoryStream())
                            {
                                stream.CopyTo(bytes);
                                shape.ImageData.ImageBytes = bytes.ToArray();
                            }
                            shape.ImageData.Extension = image.ContentType.Split('/').Last();
                        }
                        target.AppendChild(shape);
                        break;
                }
            }
            flush();
        }
    }
}
