/*
 * Copies a topic's task onto the writer, with both dates passed through DataUtils.ClampDate and
 * duplicate resources removed; HasData tells the factory whether any task field is present.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MmExcel.Core.ImportViews
{
    internal class TaskView : TopicView
    {
        private IEnumerable<ImportLayout.TaskColumn> m_settings;
        internal TaskView(TopicData topicData, ITopicWriter writer,
            IEnumerable<ImportLayout.TaskColumn> settings) : base(topicData, writer)
        {
            m_settings = settings;
        }

        internal override bool Render()
        {
            // Render returns true whether or not a task was written.
            bool handled = true;

            if (HasData(m_topicData))
            {
                // Distinct keeps the first occurrence of each resource, so [a, b, a] becomes [a,
                // b].
                TopicData.TaskInfo task = new TopicData.TaskInfo()
                {
                    StartDate = DataUtils.ClampDate(m_topicData.Task.StartDate),
                    DueDate = DataUtils.ClampDate(m_topicData.Task.DueDate),
                    Resources = m_topicData.Task.Resources.Distinct().ToList()
                };

                m_writer.Task = task;
            }

            return handled;
        }

        internal static bool HasData(TopicData topicData)
        {
            // One field is enough: a due date alone counts, while a null topic or task gives
            // false.
            return topicData?.Task?.StartDate != null ||
                   topicData?.Task?.DueDate != null ||
                   topicData?.Task?.Resources?.Any() == true;
        }
    }
}
