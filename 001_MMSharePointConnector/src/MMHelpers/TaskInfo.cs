/*
 * Snapshots a topic's task dates, priority, progress and resources when constructed and compares
 * snapshots by value. GetChangedData takes a fresh snapshot of the topic and yields one
 * ColumnValue per task field that is mapped to a column present in the schema and has changed.
 * Without an initial snapshot, a field counts as changed when it holds a non-default value; with
 * one, when it differs from that snapshot.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MMSharePointConnector.Data;
using Elnerex.MindManager.Interop;
using O365Comm.Columns;
using Elnerex.RemoteData;

namespace MMSharePointConnector.MMHelpers
{
    internal class TaskInfo
    {
        internal MmTaskPriority Priority
        {
            get;
        }

        internal int Complete
        {
            get;
        }

        internal DateTime? StartDate
        {
            get;
        }

        internal DateTime? DueDate
        {
            get;
        }

        internal string Resources
        {
            get;
        }

        internal TaskInfo(Topic topic)
        {
           using(var taskWrapper = Elnerex.ComUtilities.CreateComObjectWrapper<Task>(topic.Task))
           {
               Task task = taskWrapper.Item;
               // Dates stay null unless the task reports them as set.
               if (task.HasStartDate)
                   StartDate = task.StartDate;
               if (task.HasDueDate)
                   DueDate = task.DueDate;

               Priority = task.Priority;
               Complete = task.Complete;
               Resources = task.Resources;
           }
        }

        public override bool Equals(object o)
        {
            bool result = ReferenceEquals(this, o);
            if (!result && o is TaskInfo)
            {
                TaskInfo otherInfo = o as TaskInfo;
                // Null dates compare as DateTime's default value, so a missing date equals a date
                // of DateTime.MinValue.
                result = StartDate.GetValueOrDefault() == otherInfo.StartDate.GetValueOrDefault() &&
                    DueDate.GetValueOrDefault() == otherInfo.DueDate.GetValueOrDefault() &&
                    Priority == otherInfo.Priority &&
                    Complete == otherInfo.Complete &&
                    Resources == otherInfo.Resources;
            }
            return result;
        }

        public override int GetHashCode()
        {
            return Elnerex.HashUtilities.CombineOrderedHashes(
                StartDate.HasValue ? StartDate.GetHashCode() : 0,
                DueDate.HasValue ? DueDate.GetHashCode() : 0,
                Priority.GetHashCode(),
                Complete.GetHashCode(),
                Resources?.GetHashCode() ?? 0);
        }

        /// <summary>
        /// As an iterator, it reads the topic only when the result is enumerated, so the topic must
        /// still be usable then. Only the first mapping for each topic field is used, and a mapping
        /// whose internal name is not in the schema yields nothing. Example: initial Complete 50
        /// and current 50 yields nothing for progress; with no initial snapshot and current 0 it
        /// also yields nothing; initial 50 and current 0 yields 0.
        /// </summary>
        internal static IEnumerable<ColumnValue> GetChangedData(Topic topic, IReadOnlyDictionary<string, BaseColumn> schema, IEnumerable<SPFieldMapping> mappings,
            TaskInfo initialTaskInfo = null)
        {
            TaskInfo currTaskInfo = new TaskInfo(topic);
            var hasInitState = initialTaskInfo != null;

            // For the two dates the mapping is looked up before the change test; for the other
            // fields the change test comes first.
            var startMapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.StartDate);
            // A cleared date compares unequal to the snapshot and is sent as the host's null
            // date, which is written as SharePoint's empty date.
            if (startMapping != null && schema.TryGetValue(startMapping.InternalName, out BaseColumn mappedColumn) &&
                ((!hasInitState && currTaskInfo.StartDate != null)
                || (hasInitState && currTaskInfo.StartDate != initialTaskInfo.StartDate)))
                yield return new ColumnValue(mappedColumn, currTaskInfo.StartDate ?? MMUtils.GetMMNullDate(), startMapping.TopicField);

            var dueDateMapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.DueDate);
            if (dueDateMapping != null && schema.TryGetValue(dueDateMapping.InternalName, out mappedColumn) &&
                ((!hasInitState && currTaskInfo.DueDate != null)
                || (hasInitState && currTaskInfo.DueDate != initialTaskInfo.DueDate)))
                yield return new ColumnValue(mappedColumn, currTaskInfo.DueDate ?? MMUtils.GetMMNullDate(), dueDateMapping.TopicField);

            // With no snapshot, a priority equal to the enum's default value is not sent.
            if ((!hasInitState && currTaskInfo.Priority != default(MmTaskPriority))
                || (hasInitState && currTaskInfo.Priority != initialTaskInfo.Priority))
            {
                var mapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.Priority);
                if (mapping != null && schema.TryGetValue(mapping.InternalName, out mappedColumn))
                    yield return new ColumnValue(mappedColumn, currTaskInfo.Priority, mapping.TopicField);
            }

            if ((!hasInitState && currTaskInfo.Complete != 0)
                || (hasInitState && currTaskInfo.Complete != initialTaskInfo.Complete))
            {
                var mapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.Progress);
                if (mapping != null && schema.TryGetValue(mapping.InternalName, out mappedColumn))
                    yield return new ColumnValue(mappedColumn, currTaskInfo.Complete, mapping.TopicField);
            }

            // With a snapshot, a change between null and empty resources counts as a change and
            // sends the current value.
            if ((!hasInitState && !string.IsNullOrEmpty(currTaskInfo.Resources))
                || (hasInitState && currTaskInfo.Resources != initialTaskInfo.Resources))
            {
                var mapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.Resource);
                if (mapping != null && schema.TryGetValue(mapping.InternalName, out mappedColumn))
                    yield return new ColumnValue(mappedColumn, currTaskInfo.Resources, mapping.TopicField);
            }
        }
    }
}
