// Stand-in for Aspose.Words (document library): HTML into the document model (paragraphs,
// bold/italic/underline/strike from tags or inline styles, line breaks, lists, links).
using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using HtmlAgilityPack;

namespace Aspose.Words
{
    /// <summary>
    /// Parses HTML with HtmlAgilityPack into the flat paragraph model rather than the node tree.
    /// Block tags start paragraphs, and inline tags and style attributes set marks that are carried
    /// down through copied state. Whitespace is collapsed outside pre. Table rows become paragraphs
    /// with their cells apart by tabs, and images are dropped, while Aspose.Words loads HTML into
    /// its full node tree with tables and images.
    /// </summary>
    internal static class HtmlReader
    {
        private class State
        {
            public bool Bold, Italic, Underline, Strike, Pre;
            public string Link;
            public State Copy() => (State)MemberwiseClone();
        }

        internal static bool LooksLikeHtml(byte[] data, Encoding encoding)
        {
            var head = encoding.GetString(data, 0, Math.Min(data.Length, 2048));
            return Regex.IsMatch(head, @"<\s*(html|body|p|div|span|b|i|u|ul|ol|br)\b", RegexOptions.IgnoreCase);
        }

        internal static Body Read(string html)
        {
            var document = new HtmlDocument();
            document.LoadHtml(html ?? string.Empty);
            var body = new Body();
            var root = document.DocumentNode.SelectSingleNode("//body") ?? document.DocumentNode;
            var reader = new Reader(body);
            reader.Walk(root, new State(), 0, false);
            body.Paragraphs.RemoveAll(p => p.Runs.Count == 0 && p.ListLevel == 0);
            foreach (var p in body.Paragraphs)
            {
                TrimParagraph(p);
            }
            return body;
        }

        private static void TrimParagraph(ParagraphModel p)
        {
            var first = p.Runs.FirstOrDefault(r => !r.LineBreak);
            if (first != null) first.Text = first.Text.TrimStart();
            var last = p.Runs.LastOrDefault(r => !r.LineBreak);
            if (last != null) last.Text = last.Text.TrimEnd();
            p.Runs.RemoveAll(r => !r.LineBreak && r.Text.Length == 0);
        }

        private class Reader
        {
            private readonly Body m_body;
            private ParagraphModel m_current;

            public Reader(Body body)
            {
                m_body = body;
            }

            private ParagraphModel Current => m_current ?? (m_current = NewParagraph());

            private ParagraphModel NewParagraph()
            {
                var p = new ParagraphModel();
                m_body.Paragraphs.Add(p);
                return p;
            }

            private void EndParagraph() => m_current = null;

            public void Walk(HtmlNode node, State state, int listLevel, bool ordered)
            {
                var number = 0;
                foreach (var child in node.ChildNodes)
                {
                    if (child.NodeType == HtmlNodeType.Text)
                    {
                        AddText(HtmlEntity.DeEntitize(child.InnerText), state);
                        continue;
                    }
                    if (child.NodeType != HtmlNodeType.Element)
                    {
                        continue;
                    }
                    var name = child.Name.ToLowerInvariant();
                    var inner = ApplyStyle(child, state.Copy());
                    switch (name)
                    {
                        case "head":
                        case "script":
                        case "style":
                        case "title":
                            break;
                        case "br":
                            Current.Runs.Add(new RunModel { LineBreak = true });
                            break;
                        case "ul":
                        case "ol":
                            EndParagraph();
                            Walk(child, inner, listLevel + 1, name == "ol");
                            EndParagraph();
                            break;
                        case "li":
                            EndParagraph();
                            var item = Current;
                            item.ListLevel = Math.Max(1, listLevel);
                            item.Ordered = ordered;
                            item.Number = ++number;
                            Walk(child, inner, listLevel, ordered);
                            EndParagraph();
                            break;
                        case "p":
                        case "div":
                        case "blockquote":
                        case "pre":
                        case "h1":
                        case "h2":
                        case "h3":
                        case "h4":
                        case "h5":
                        case "h6":
                        case "tr":
                            EndParagraph();
                            // A heading gets bold runs and a level number here, while Aspose.Words
                            // gives the paragraph a Heading style.
                            if (name.Length == 2 && name[0] == 'h' && char.IsDigit(name[1]))
                            {
                                Current.HeadingLevel = name[1] - '0';
                                inner.Bold = true;
                            }
                            inner.Pre |= name == "pre";
                            Walk(child, inner, listLevel, ordered);
                            EndParagraph();
                            break;
                        case "td":
                        case "th":
                            if (Current.Runs.Count > 0) AddText("\t", inner);
                            Walk(child, inner, listLevel, ordered);
                            break;
                        default:
                            Walk(child, inner, listLevel, ordered);
                            break;
                    }
                }
            }

            private void AddText(string text, State state)
            {
                if (!state.Pre)
                {
                    text = Regex.Replace(text, @"\s+", " ");
                    if (text == " " && (m_current == null || m_current.Runs.Count == 0 || m_current.Runs.Last().LineBreak)) return;
                }
                var lines = text.Replace("\r", string.Empty).Split('\n');
                for (var i = 0; i < lines.Length; i++)
                {
                    if (i > 0) Current.Runs.Add(new RunModel { LineBreak = true });
                    if (lines[i].Length == 0) continue;
                    Current.Runs.Add(new RunModel
                    {
                        Text = lines[i],
                        Bold = state.Bold,
                        Italic = state.Italic,
                        Underline = state.Underline,
                        Strike = state.Strike,
                        Hyperlink = state.Link
                    });
                }
            }
        }

        private static State ApplyStyle(HtmlNode node, State state)
        {
            switch (node.Name.ToLowerInvariant())
            {
                case "b":
                case "strong":
                    state.Bold = true;
                    break;
                case "i":
                case "em":
                case "cite":
                    state.Italic = true;
                    break;
                case "u":
                case "ins":
                    state.Underline = true;
                    break;
                case "s":
                case "strike":
                case "del":
                    state.Strike = true;
                    break;
                case "a":
                    var href = node.GetAttributeValue("href", null);
                    if (!string.IsNullOrEmpty(href)) state.Link = HtmlEntity.DeEntitize(href);
                    break;
            }
            var style = (node.GetAttributeValue("style", string.Empty) ?? string.Empty).ToLowerInvariant();
            if (Regex.IsMatch(style, @"font-weight\s*:\s*(bold|[6-9]00)")) state.Bold = true;
            if (Regex.IsMatch(style, @"font-weight\s*:\s*(normal|[1-4]00)")) state.Bold = false;
            if (Regex.IsMatch(style, @"font-style\s*:\s*italic")) state.Italic = true;
            if (Regex.IsMatch(style, @"text-decoration[^;]*underline")) state.Underline = true;
            if (Regex.IsMatch(style, @"text-decoration[^;]*line-through")) state.Strike = true;
            return state;
        }
    }
}
