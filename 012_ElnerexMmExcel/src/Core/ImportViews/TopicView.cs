/*
 * Base for views that each hold one topic's data and a writer, and write their part of that topic
 * when Render is called.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core.ImportViews
{
    internal abstract class TopicView
    {
        protected readonly TopicData m_topicData;
        protected readonly ITopicWriter m_writer;

        internal TopicView(TopicData topicData, ITopicWriter writer)
        {
            m_topicData = topicData;
            m_writer = writer;
        }

        internal abstract bool Render();
    }
}
