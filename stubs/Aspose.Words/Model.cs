// Stand-in for Aspose.Words (document library): the document model readers fill and writers read.
using System.Collections.Generic;

namespace Aspose.Words
{
    internal class Body
    {
        public List<ParagraphModel> Paragraphs { get; } = new List<ParagraphModel>();
    }

    internal class ParagraphModel
    {
        public List<RunModel> Runs { get; } = new List<RunModel>();

        /// <summary>0 outside lists; 1 for a top-level list item, 2 nested, ...</summary>
        public int ListLevel { get; set; }

        public bool Ordered { get; set; }

        /// <summary>The item's number in an ordered list.</summary>
        public int Number { get; set; }

        /// <summary>1-6 for headings, 0 otherwise.</summary>
        public int HeadingLevel { get; set; }
    }

    internal class RunModel
    {
        public string Text { get; set; } = string.Empty;

        public bool Bold { get; set; }

        public bool Italic { get; set; }

        public bool Underline { get; set; }

        public bool Strike { get; set; }

        /// <summary>A line break within the paragraph (Text is empty).</summary>
        public bool LineBreak { get; set; }

        public string Hyperlink { get; set; }
    }
}
