using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.MmWordAddIn.Core.Printers;

namespace Elnerex.MmWordAddIn.Core.Commands
{
    /// <summary>
    /// Runs a topic command over the topics to print: the whole map (central topic, floating topics
    /// and all below them) or the selected topics.
    /// </summary>
    internal class PrintCommand
    {
        internal PrintCommand(IMapReader mapReader, bool isWholeMap, PrintNotesCommand topicCommand)
        {
            m_mapReader = mapReader;
            m_isWholeMap = isWholeMap;
            m_topicCommand = topicCommand;
        }

        internal IEnumerable<PrintItem> Execute()
        {
            IEnumerable<ITopicReader> topics = m_isWholeMap
                ? new[] { m_mapReader.VisibleCentralTopic }.Concat(m_mapReader.FloatingTopics).SelectMany(WithSubTopics)
                : m_mapReader.SelectedTopics;
            return topics.SelectMany(m_topicCommand.Execute).ToList();
        }

        internal static IEnumerable<ITopicReader> WithSubTopics(ITopicReader topic)
        {
            return new[] { topic }.Concat(topic.SubTopics.SelectMany(WithSubTopics));
        }

        private readonly IMapReader m_mapReader;
        private readonly bool m_isWholeMap;
        private readonly PrintNotesCommand m_topicCommand;
    }

    /// <summary>
    /// A topic with a note prints as its text (bold) and the note's lines below it; other topics
    /// print nothing.
    /// </summary>
    internal class PrintNotesCommand
    {
        internal IEnumerable<PrintItem> Execute(ITopicReader topic)
        {
            string note = topic.Note?.PlainText;
            if (string.IsNullOrWhiteSpace(note))
                return Enumerable.Empty<PrintItem>();

            return new[] { new PrintItem(topic.Text, 0, true) }.Concat(
                note.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).Select(line => new PrintItem(line, 1, false)));
        }
    }
}
