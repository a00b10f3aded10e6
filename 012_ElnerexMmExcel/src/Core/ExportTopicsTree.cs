/*
 * Reads a map's topics into a tree of nodes that copy each topic's data, and lists the nodes
 * depth-first for export. Build starts one root from the visible central topic and one from each
 * floating topic. BuildFromTopics starts one root from each topic it is given. BuildNode then
 * recurses through each topic's callouts and subtopics, filling every node through ReadTopicData.
 * Each topic reader is disposed as soon as its subtree is read, so everything the export needs is
 * copied into TopicData while the reader is still open.
 */
using System.Collections.Generic;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// The topics of a map as the export reads them: the central topic, then the floating topics,
    /// each followed by its subtopics and callouts, one grid row per topic in that order.
    /// </summary>
    internal class ExportTopicsTree
    {
        internal class Node
        {
            /// <summary>
            /// Null for a root; BuildNode passes the enclosing node to each child it builds.
            /// </summary>
            internal Node Parent { get; set; }

            internal TopicData Data { get; set; }

            internal List<Node> SubNodes { get; } = new List<Node>();
        }

        internal List<Node> Roots { get; } = new List<Node>();

        /// <summary>
        /// Every node, parents before their subnodes.
        /// </summary>
        internal IEnumerable<Node> Nodes => Roots.SelectMany(Flatten);

        internal static ExportTopicsTree Build(IMapReader reader, ExportSettings settings)
        {
            var tree = new ExportTopicsTree();
            using (var central = reader.VisibleCentralTopic)
            {
                // When the map has no visible central topic, the floating topics are the only
                // roots.
                if (central != null)
                {
                    tree.Roots.Add(BuildNode(central, null, settings));
                }
            }
            foreach (var floating in reader.FloatingTopics)
            {
                using (floating)
                {
                    tree.Roots.Add(BuildNode(floating, null, settings));
                }
            }
            return tree;
        }

        /// <summary>
        /// The given topics, each with its subtopics and callouts.
        /// </summary>
        internal static ExportTopicsTree BuildFromTopics(IEnumerable<ITopicReader> topics, ExportSettings settings)
        {
            var tree = new ExportTopicsTree();
            foreach (var topic in topics)
            {
                // The caller's topic readers are disposed here, so the caller should not use them
                // after this call.
                using (topic)
                {
                    tree.Roots.Add(BuildNode(topic, null, settings));
                }
            }
            return tree;
        }

        private static IEnumerable<Node> Flatten(Node node)
        {
            // Pre-order walk: for root A with subnodes B (holding C) and D, the result is A, B, C,
            // D.
            return new[] { node }.Concat(node.SubNodes.SelectMany(Flatten));
        }

        private static Node BuildNode(ITopicReader topic, Node parent, ExportSettings settings)
        {
            var node = new Node { Parent = parent, Data = ReadTopicData(topic, settings) };
            // Callouts come first: they belong to the topic itself, the subtopics to the next level.
            foreach (var child in topic.CalloutTopics.Concat(topic.SubTopics).ToList())
            {
                using (child)
                {
                    // Disposing the child reader here is possible only because the recursive call
                    // has already built its whole subtree.
                    node.SubNodes.Add(BuildNode(child, node, settings));
                }
            }
            return node;
        }

        internal static TopicData ReadTopicData(ITopicReader topic, ExportSettings settings)
        {
            // The lists are copied with ToList, so the data stays readable after the topic reader
            // is disposed. Comments are read only when the settings ask for them; otherwise the
            // list is empty rather than null.
            var data = new TopicData(topic.Id)
            {
                Text = topic.Text,
                NumberingPrefix = topic.NumberingPrefix,
                Type = topic.Type,
                Level = topic.Level,
                Task = topic.Task,
                Properties = topic.Properties.ToList(),
                Icons = topic.Icons.ToList(),
                Tags = topic.Tags.ToList(),
                Hyperlinks = topic.Hyperlinks.ToList(),
                Relationships = topic.Relationships.ToList(),
                Comments = settings.IsCommentsRequied ? topic.Comments.ToList() : new List<TopicData.Comment>()
            };
            var note = topic.Note;
            // A topic without a note leaves Notes empty.
            if (note != null)
            {
                data.Notes.Add(note);
            }
            // When formatting is not requested, Format is left unset.
            if (settings.IsFormattingRequied)
            {
                data.Format = new TopicData.FormatSettings
                {
                    FillColor = ValueOf(topic.FillColor),
                    LineColor = ValueOf(topic.LineColor),
                    TextColor = ValueOf(topic.TextColor),
                    NoBorderShape = topic.NoBorderShape
                };
                var font = topic.Font;
                // A missing or default font leaves Font unset. A size of zero or less becomes null
                // instead of being written as a size.
                if (font != null && !font.IsDefault)
                {
                    data.Format.Font = new TopicData.FontSettings
                    {
                        Name = font.Name,
                        Size = font.Size > 0 ? font.Size : (float?)null,
                        Bold = font.Bold,
                        Italic = font.Italic,
                        Strikethrough = font.Strikethrough,
                        Underline = font.Underline
                    };
                }
            }
            return data;
        }

        private static System.Drawing.Color? ValueOf(ColorWithDefault color)
        {
            // Null and default colors both become null, so only colors set on the topic itself are
            // carried into the format.
            return (color == null || color.IsDefault) ? (System.Drawing.Color?)null : color.Color;
        }
    }
}
