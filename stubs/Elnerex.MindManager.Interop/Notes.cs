// Stand-in for the host's topic notes: rich text kept as XHTML (the body's paragraphs and inline marks), read
// as plain text (Text) or XHTML (TextXHTML); edited at a cursor or selection measured in the plain text; RTF
// taken in at the cursor (the host's own RTF reading: paragraphs, line breaks, bold/italic/underline, escaped
// characters); images kept in the note and referred to as mmnotes:NAME.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Elnerex.MindManager.Interop
{
    public class Notes
    {
        internal const string ImageScheme = "mmnotes:";
        internal readonly Dictionary<string, byte[]> Images = new Dictionary<string, byte[]>();
        private string _body = string.Empty;
        private string _text = string.Empty;
        // For each character of the plain text: where its markup starts and ends in the body.
        private readonly List<int> _from = new List<int>(), _to = new List<int>();
        private int _selStart, _selEnd;
        internal Topic Owner;

        public string Text { get { return _text; } set { SetBody(ParagraphsOf(value)); } }

        public string TextXHTML
        {
            get { return "<html xmlns=\"http://www.w3.org/1999/xhtml\"><body>" + _body + "</body></html>"; }
            set
            {
                string xhtml = value ?? string.Empty;
                Match body = Regex.Match(xhtml, @"<body\b[^>]*>(.*)</body\s*>", RegexOptions.Singleline | RegexOptions.IgnoreCase);
                SetBody(body.Success ? body.Groups[1].Value : xhtml);
            }
        }

        public bool IsEmpty { get { return _text.Length == 0 && _body.IndexOf("<img", StringComparison.OrdinalIgnoreCase) < 0; } }
        /// <summary>The note holds only paragraphs of text: no marks, links, lists or images.</summary>
        public bool IsPlainText { get { return _body == ParagraphsOf(_text); } }
        public bool ReadOnly { get; set; }
        public int CursorPosition { get; set; }

        /// <summary>The selected text; setting it replaces the selection.</summary>
        public string SelectedText
        {
            get { return _text.Substring(_selStart, _selEnd - _selStart); }
            set
            {
                Replace(_selStart, _selEnd, Regex.Replace(Escape(value ?? string.Empty), "\r\n|\r|\n", "<br />"));
                _selEnd = _selStart + (value ?? string.Empty).Length;
            }
        }

        public void SetSelection(int start, int end)
        {
            _selStart = Math.Max(0, Math.Min(start, _text.Length));
            _selEnd = Math.Max(_selStart, Math.Min(end, _text.Length));
        }

        public int Find(string text, int start)
        {
            return _text.IndexOf(text, Math.Min(start, _text.Length), StringComparison.Ordinal);
        }

        /// <summary>Keeps a copy of the image file in the note; answers the address the XHTML refers to it by.</summary>
        public string AddImage(string fileName)
        {
            string name = Path.GetFileName(fileName);
            for (int n = 2; Images.ContainsKey(name); n++) name = Path.GetFileNameWithoutExtension(fileName) + n + Path.GetExtension(fileName);
            Images[name] = File.ReadAllBytes(fileName);
            return ImageScheme + name;
        }

        /// <summary>Puts the image (kept in the note), linked to the address, at the cursor.</summary>
        public void InsertImageHyperlink(string uri, string file, string tooltip)
        {
            string image = "<img src=\"" + Escape(AddImage(file)) + "\" alt=\"" + Escape(Path.GetFileName(file)) + "\" />";
            Insert("<a href=\"" + Escape(uri) + "\" title=\"" + Escape(tooltip ?? string.Empty) + "\">" + image + "</a>");
        }

        /// <summary>Puts the RTF's content at the cursor: at the end as paragraphs of their own, else in the line.</summary>
        public void InsertRTF(string rtf)
        {
            List<string> paragraphs = RtfParagraphs(rtf ?? string.Empty);
            if (CursorPosition >= _text.Length) SetBody(_body + string.Concat(paragraphs.Select(p => "<p>" + p + "</p>")));
            else Insert(string.Join("<br />", paragraphs));
        }

        public void Commit() { }

        private void Insert(string markup)
        {
            int at = Math.Max(0, Math.Min(CursorPosition, _text.Length));
            Replace(at, at, markup);
        }

        /// <summary>Replaces the markup of the plain text's characters start..end (exclusive) with the given markup.</summary>
        private void Replace(int start, int end, string markup)
        {
            if (_body.Length == 0)
            {
                SetBody("<p>" + markup + "</p>");
                return;
            }
            int from = start < _text.Length ? _from[start] : (_text.Length > 0 ? _to[_text.Length - 1] : _body.Length);
            int to = end > start ? _to[end - 1] : from;
            SetBody(_body.Substring(0, from) + markup + _body.Substring(to));
        }

        private static readonly Regex Token = new Regex(@"<!--.*?-->|<[!?][^>]*>|<(/?)([a-zA-Z][a-zA-Z0-9]*)[^>]*>|[^<]+|<", RegexOptions.Singleline);
        private static readonly Regex Entity = new Regex(@"&(#[0-9]+|#x[0-9a-fA-F]+|[a-zA-Z]+);");
        private static readonly HashSet<string> Blocks = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "p", "div", "li", "ul", "ol", "table", "tr", "h1", "h2", "h3", "h4", "h5", "h6", "blockquote", "pre"
        };

        /// <summary>A change of the note is a change of its topic (the host's topic-changed event).</summary>
        private void SetBody(string body)
        {
            if (Owner != null) Owner.Change(() => KeepBody(body)); else KeepBody(body);
        }

        /// <summary>Keeps the body and works out its plain text: blocks and line breaks end lines, spaces collapse.</summary>
        private void KeepBody(string body)
        {
            _body = body;
            StringBuilder text = new StringBuilder();
            _from.Clear();
            _to.Clear();
            bool lineEnded = false;
            int lastEnd = 0;
            Action<string, int, int> add = (s, from, to) =>
            {
                foreach (char c in s) { text.Append(c); _from.Add(from); _to.Add(to); }
            };
            Action dropSpace = () =>
            {
                if (text.Length > 0 && text[text.Length - 1] == ' ') { text.Length--; _from.RemoveAt(_from.Count - 1); _to.RemoveAt(_to.Count - 1); }
            };
            foreach (Match m in Token.Matches(body))
            {
                if (m.Groups[2].Success)
                {
                    string tag = m.Groups[2].Value;
                    if (tag.Equals("br", StringComparison.OrdinalIgnoreCase))
                    {
                        dropSpace();
                        add(Environment.NewLine, m.Index, m.Index + m.Length);
                        lastEnd = m.Index + m.Length;
                    }
                    else if (Blocks.Contains(tag) && text.Length > 0)
                    {
                        lineEnded = true;
                    }
                    continue;
                }
                if (m.Value.StartsWith("<!") || m.Value.StartsWith("<?")) continue;
                for (int i = 0; i < m.Length; )
                {
                    int at = m.Index + i;
                    Match entity = body[at] == '&' ? Entity.Match(body, at) : Match.Empty;
                    int length = entity.Success && entity.Index == at ? entity.Length : 1;
                    string s = length > 1 ? WebUtility.HtmlDecode(entity.Value) : body[at].ToString();
                    i += length;
                    if (length == 1 && char.IsWhiteSpace(s, 0))
                    {
                        bool lineStart = text.Length == 0 || lineEnded || text[text.Length - 1] == ' ' || text[text.Length - 1] == '\n';
                        if (lineStart) continue;
                        s = " ";
                    }
                    if (lineEnded)
                    {
                        dropSpace();
                        add(Environment.NewLine, lastEnd, at);
                        lineEnded = false;
                    }
                    add(s, at, at + length);
                    lastEnd = at + length;
                }
            }
            dropSpace();
            _text = text.ToString();
            _selStart = Math.Min(_selStart, _text.Length);
            _selEnd = Math.Min(Math.Max(_selEnd, _selStart), _text.Length);
        }

        /// <summary>Plain text as the body of paragraphs: one per line.</summary>
        private static string ParagraphsOf(string text)
        {
            if (string.IsNullOrEmpty(text)) return string.Empty;
            return string.Concat(Regex.Split(text, "\r\n|\r|\n").Select(line => "<p>" + Escape(line) + "</p>"));
        }

        private static string Escape(string text)
        {
            return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;");
        }

        private static readonly Regex RtfDestination = new Regex(@"\G\\(\*|fonttbl|colortbl|stylesheet|info|pict)");
        private static readonly Regex RtfControl = new Regex(@"\G(?:([a-z]+)(-?\d+)? ?|'([0-9a-fA-F]{2})|(.))", RegexOptions.Singleline);

        /// <summary>
        /// The paragraphs of an RTF text as XHTML: groups of destinations ({\*...}, font and colour tables) are
        /// dropped, \par ends a paragraph, \line breaks the line, \b \i \ul (and their ends) mark the text,
        /// \'hh and \uN become their characters.
        /// </summary>
        internal static List<string> RtfParagraphs(string rtf)
        {
            List<string> paragraphs = new List<string>();
            StringBuilder current = new StringBuilder();
            string[] open = new string[0];
            string[] marks = { "b", "i", "u" };
            bool[] on = new bool[3];
            Stack<bool[]> saved = new Stack<bool[]>();
            Stack<bool> skipStack = new Stack<bool>();
            bool skip = false;
            // \'hh characters are in the text's ANSI code page (\ansicpgN), Windows-1252 unless named.
            Match codePage = Regex.Match(rtf, @"\\ansicpg(\d+)");
            Encoding ansi = Encoding.GetEncoding(codePage.Success ? int.Parse(codePage.Groups[1].Value, CultureInfo.InvariantCulture) : 1252);
            Action<string> close = end =>
            {
                foreach (string tag in open.Reverse()) current.Append("</" + tag + ">");
                open = new string[0];
                if (end != null)
                {
                    paragraphs.Add(current.ToString());
                    current.Clear();
                }
            };
            Action<string> emit = s =>
            {
                string[] wanted = marks.Where((tag, i) => on[i]).ToArray();
                if (!wanted.SequenceEqual(open))
                {
                    close(null);
                    foreach (string tag in wanted) current.Append("<" + tag + ">");
                    open = wanted;
                }
                current.Append(s == "\n" ? "<br />" : Escape(s));
            };
            for (int i = 0; i < rtf.Length; ++i)
            {
                char c = rtf[i];
                if (c == '{')
                {
                    skipStack.Push(skip);
                    saved.Push((bool[])on.Clone());
                    skip = skip || RtfDestination.Match(rtf, i + 1).Success;
                }
                else if (c == '}')
                {
                    skip = skipStack.Count > 0 && skipStack.Pop();
                    if (saved.Count > 0) on = saved.Pop();
                }
                else if (c == '\\')
                {
                    Match word = RtfControl.Match(rtf, i + 1);
                    i += word.Length;
                    if (skip) continue;
                    string name = word.Groups[1].Value;
                    bool value = !word.Groups[2].Success || word.Groups[2].Value != "0";
                    if (word.Groups[3].Success) emit(ansi.GetString(new[] { Convert.ToByte(word.Groups[3].Value, 16) }));
                    else if (word.Groups[4].Success) emit(word.Groups[4].Value);
                    else if (name == "par") close(string.Empty);
                    else if (name == "line") emit("\n");
                    else if (name == "tab") emit("\t");
                    else if (name == "b") on[0] = value;
                    else if (name == "i") on[1] = value;
                    else if (name == "ul") on[2] = value;
                    else if (name == "ulnone") on[2] = false;
                    else if (name == "plain") on = new bool[3];
                    else if (name == "u" && word.Groups[2].Success)
                    {
                        emit(((char)int.Parse(word.Groups[2].Value, CultureInfo.InvariantCulture)).ToString());
                        // The character that stands in for it in readers without Unicode.
                        if (i + 1 < rtf.Length && rtf[i + 1] != '\\' && rtf[i + 1] != '{' && rtf[i + 1] != '}') ++i;
                    }
                }
                else if (!skip && c != '\r' && c != '\n')
                {
                    emit(c.ToString());
                }
            }
            if (current.Length > 0) close(string.Empty);
            return paragraphs;
        }
    }
}
