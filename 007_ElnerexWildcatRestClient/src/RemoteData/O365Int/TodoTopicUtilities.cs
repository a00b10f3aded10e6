/*
 * Builds and parses the composite string ids that tie queries, tasks, checklist items and fields
 * to topics, all through BaseTopicUtilities. A parse succeeds only when ParseComplexId returns
 * exactly as many parts as the matching builder passes in. On failure, every out value is set to
 * an empty string. Query and field ids both use one part, and task topic and check-item field ids
 * both use two, so the part count alone cannot tell those kinds apart. Callers must already know
 * which kind of id they hold.
 */
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Linq;


namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Defines the <see cref="TodoTopicUtilities" />.
    /// </summary>
    internal static class TodoTopicUtilities
    {
        internal static string BuildQueryTopicId(string queryId)
        {
            return BaseTopicUtilities.BuildComplexId(queryId);
        }

        /// <summary>
        /// For example, if parsing yields two parts, as expected for a task topic id, this returns
        /// false and sets queryId to empty.
        /// </summary>
        internal static bool TryParseQueryTopicId(string id, out string queryId)
        {
            var parts = BaseTopicUtilities.ParseComplexId(id);
            bool succeeded = (parts.Count() == 1);
            queryId = (succeeded ? parts.First() : string.Empty);
            return succeeded;
        }

        internal static string BuildTaskTopicId(string taskListId, string taskId)
        {
            return BaseTopicUtilities.BuildComplexId(taskListId, taskId);
        }

        /// <summary>
        /// Parts are read in the order the builder takes them: list id first, then task id.
        /// </summary>
        internal static bool TryParseTaskTopicId(string id, out string taskListId, out string taskId)
        {
            var parts = BaseTopicUtilities.ParseComplexId(id);
            bool succeeded = (parts.Count() == 2);
            taskListId = (succeeded ? parts.First() : string.Empty);
            taskId = (succeeded ? parts.Skip(1).First() : string.Empty);
            return succeeded;
        }

        internal static string BuildCheckItemTopicId(string taskListId, string taskId, string checkItemId)
        {
            return BaseTopicUtilities.BuildComplexId(taskListId, taskId, checkItemId);
        }

        /// <summary>
        /// Three parts map to list, task and checklist item ids in that order. An id that parses to
        /// only a list and a task fails and leaves all three outputs empty.
        /// </summary>
        internal static bool TryParseCheckItemTopicId(string id, out string taskListId, out string taskId, out string checkItemId)
        {
            var parts = BaseTopicUtilities.ParseComplexId(id);
            bool succeeded = (parts.Count() == 3);
            taskListId = (succeeded ? parts.First() : string.Empty);
            taskId = (succeeded ? parts.Skip(1).First() : string.Empty);
            checkItemId = (succeeded ? parts.Skip(2).First() : string.Empty);
            return succeeded;
        }

        internal static string BuildFieldId(string fieldId)
        {
            return BaseTopicUtilities.BuildComplexId(fieldId);
        }

        internal static bool TryParseFieldId(string id, out string fieldId)
        {
            var parts = BaseTopicUtilities.ParseComplexId(id);
            bool succeeded = (parts.Count() == 1);
            fieldId = (succeeded ? parts.First() : string.Empty);
            return succeeded;
        }

        internal static string BuildCheckItemFieldId(string fieldId, string checkItemId)
        {
            return BaseTopicUtilities.BuildComplexId(fieldId, checkItemId);
        }

        internal static bool TryParseCheckItemFieldId(string id, out string fieldId, out string checkItemId)
        {
            var parts = BaseTopicUtilities.ParseComplexId(id);
            bool succeeded = (parts.Count() == 2);
            fieldId = (succeeded ? parts.First() : string.Empty);
            checkItemId = (succeeded ? parts.Skip(1).First() : string.Empty);
            return succeeded;
        }
    }
}
