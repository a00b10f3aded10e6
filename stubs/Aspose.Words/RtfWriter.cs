// Stand-in for Aspose.Words (document library): the document model as RTF 1.x (paragraphs,
// character marks, line breaks, bulleted and numbered list items, hyperlink fields).
using System.IO;
using System.Text;
using Aspose.Words.Saving;

namespace Aspose.Words
{
    internal static class RtfWriter
    {
        internal static void Write(Body body, Stream stream, RtfSaveOptions options)
        {
            var rtf = new StringBuilder();
            rtf.Append(@"{\rtf1\ansi\ansicpg1252\deff0");
            rtf.Append(@"{\fonttbl{\f0\fswiss Calibri;}{\f1\fnil\fcharset2 Symbol;}}");
            rtf.Append(@"{\colortbl;\red0\green0\blue255;}");
            // ExportCompactSize here only drops the line breaks after the header and after each
            // paragraph. In Aspose.Words it makes the output smaller by leaving out what
            // right-to-left text needs to show correctly.
            rtf.Append(options.ExportCompactSize ? string.Empty : "\r\n");
            foreach (var paragraph in body.Paragraphs)
            {
                rtf.Append(@"\pard\plain\f0\fs22");
                if (paragraph.ListLevel > 0)
                {
                    var indent = 360 * paragraph.ListLevel;
                    rtf.Append($@"\fi-360\li{indent} ");
                    rtf.Append(paragraph.Ordered ? $"{paragraph.Number}.\\tab " : @"{\f1\'b7}\tab ");
                }
                else if (paragraph.HeadingLevel > 0)
                {
                    rtf.Append($@"\fs{36 - 2 * paragraph.HeadingLevel} ");
                }
                else
                {
                    rtf.Append(' ');
                }
                foreach (var run in paragraph.Runs)
                {
                    if (run.LineBreak)
                    {
                        rtf.Append(@"\line ");
                        continue;
                    }
                    var marks = (run.Bold ? @"\b" : string.Empty) + (run.Italic ? @"\i" : string.Empty) +
                        (run.Underline ? @"\ul" : string.Empty) + (run.Strike ? @"\strike" : string.Empty);
                    var text = Escape(run.Text);
                    if (run.Hyperlink != null)
                    {
                        rtf.Append($@"{{\field{{\*\fldinst{{HYPERLINK ""{Escape(run.Hyperlink)}""}}}}{{\fldrslt{{\ul\cf1{marks} {text}}}}}}}");
                    }
                    else
                    {
                        rtf.Append(marks.Length > 0 ? $"{{{marks} {text}}}" : text);
                    }
                }
                rtf.Append(@"\par");
                rtf.Append(options.ExportCompactSize ? string.Empty : "\r\n");
            }
            rtf.Append('}');
            var bytes = Encoding.ASCII.GetBytes(rtf.ToString());
            stream.Write(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Escapes \ { } and writes characters beyond ASCII as \uN? (signed 16-bit).
        /// </summary>
        internal static string Escape(string text)
        {
            var result = new StringBuilder();
            foreach (var c in text)
            {
                if (c == '\\' || c == '{' || c == '}') result.Append('\\').Append(c);
                else if (c == '\t') result.Append(@"\tab ");
                else if (c > 127) result.Append(@"\u").Append((short)c).Append('?');
                else result.Append(c);
            }
            return result.ToString();
        }
    }
}
