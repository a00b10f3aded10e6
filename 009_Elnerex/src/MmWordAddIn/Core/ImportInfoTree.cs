using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.Core
{
    /// <summary>
    /// The topics made so far, from the map's central topic down, with what was read for each.
    /// </summary>
    internal class ImportInfoTree
    {
        internal ImportInfoTree(ITopicWriter centralTopic)
        {
            RootItem = new ImportTopicInfo(centralTopic, null);
        }

        internal ImportTopicInfo RootItem { get; }

        /// <summary>
        /// True until a paragraph has been taken for the central topic or a topic below it.
        /// </summary>
        internal bool IsEmpty => RootItem.Paragraph == null && !RootItem.Children.Any();
    }

    /// <summary>
    /// One imported topic: where its paragraph stood (scope, level, indent), its id in the exported
    /// map, and the data collected for it. Enumerating it gives the topic and all below it.
    /// </summary>
    internal class ImportTopicInfo : IEnumerable<ImportTopicInfo>
    {
        internal ImportTopicInfo(ITopicWriter topic, ImportTopicInfo parent)
        {
            ImportedTopic = topic;
            Parent = parent;
        }

        internal ITopicWriter ImportedTopic { get; }
        internal ImportTopicInfo Parent { get; }
        internal bool HasParent => Parent != null;
        internal ITopicWriter ParentTopic => Parent?.ImportedTopic;
        internal List<ImportTopicInfo> Children { get; } = new List<ImportTopicInfo>();

        internal bool IsCallout => (ImportedTopic as ITopicReader)?.Type == TopicType.Callout;
        internal bool IsCalloutDescendant => HasParent && (Parent.IsCallout || Parent.IsCalloutDescendant);

        internal Paragraph Paragraph { get; private set; }
        internal int ScopeLevel { get; private set; }
        internal int ParagraphLevel { get; private set; }
        internal double ParagraphIndent { get; private set; }

        internal string OriginalId { get; set; }

        internal List<RelationshipInfo> Relationships { get; set; }
        internal bool HasRelationships => Relationships?.Any() == true;

        internal TopicData.TaskInfo TaskInfo { get; set; }
        internal bool HasTaskInfo => TaskInfo != null;

        internal List<BaseDocumentNode> NotesInfo { get; set; }
        internal bool HasNotesInfo => NotesInfo?.Any() == true;

        /// <summary>
        /// Whether a callout stands between this topic and the ancestor (both left out).
        /// </summary>
        internal bool HasCalloutAncestor(ImportTopicInfo ancestor)
        {
            for (ImportTopicInfo info = Parent; info != null && info != ancestor; info = info.Parent)
            {
                if (info.IsCallout)
                    return true;
            }
            return false;
        }

        internal void FillInfo(Paragraph paragraph, int scopeLevel)
        {
            Paragraph = paragraph;
            ScopeLevel = scopeLevel;
            ParagraphIndent = paragraph.LeftIndent;
        }

        internal ImportTopicInfo AddChildren(ITopicWriter topic, Paragraph paragraph, int scopeLevel, int paragraphLevel)
        {
            var child = new ImportTopicInfo(topic, this) { ParagraphLevel = paragraphLevel };
            child.FillInfo(paragraph, scopeLevel);
            Children.Add(child);
            return child;
        }

        public IEnumerator<ImportTopicInfo> GetEnumerator()
        {
            return new[] { this }.Concat(Children.SelectMany(child => child)).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
