/*
 * Builds the list of views that have something to write for one tree node: each view type's
 * HasData check decides whether it is added, and each view gets the columns of its own type from
 * the layout level that matches the topic's depth.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MmExcel.Core.ImportViews
{
    internal static class TopicViewFactory
    {
        internal static IEnumerable<TopicView> CreateViews(ImportTopicsTree.Node node, ITopicWriter writer, ImportSettings settings)
        {
            List<TopicView> views = new List<TopicView>();
            TopicData topicData = node.Data;
            // The topic's Level indexes the layout's Levels, so a topic at level 2 uses the third
            // configured level.
            ImportLayout.Level settingsForTopicDepth = settings.Layout.Levels.ElementAtOrDefault(topicData.Level);

            if (PropertyView.HasData(topicData))
            {
                views.Add(new PropertyView(topicData, writer, settingsForTopicDepth.Data.OfType<ImportLayout.PropertyColumn>()));
            }

            if (NotesView.HasData(topicData))
            {
                views.Add(new NotesView(topicData, writer, settingsForTopicDepth.Data.OfType<ImportLayout.NoteColumn>()));
            }

            if (TaskView.HasData(topicData))
            {
                views.Add(new TaskView(topicData, writer, settingsForTopicDepth.Data.OfType<ImportLayout.TaskDateColumn>()));
            }

            if (HyperlinkView.HasData(topicData))
            {
                views.Add(new HyperlinkView(topicData, writer, settingsForTopicDepth.Data.OfType<ImportLayout.HyperlinkColumn>()));
            }

            if (TagView.HasData(topicData))
            {
                views.Add(new TagView(topicData, writer, settingsForTopicDepth.Data.OfType<ImportLayout.TagColumn>()));
            }

            // Views come back in a fixed order: property, notes, task, hyperlink, tag; the list is
            // empty when no check passes.
            return views;
        }
    }
}
