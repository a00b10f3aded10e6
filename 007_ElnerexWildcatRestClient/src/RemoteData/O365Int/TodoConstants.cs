/*
 * Holds the string constants of the to-do feature: its feature name, the personal and business web
 * hosts, and the member names that the to-do models use as DataMember names. It also maps some
 * field names and the importance and status enum values to display labels from Resources. Each
 * dictionary is built once, when the type is first initialized, so its labels are whatever the
 * Resources properties return at that moment.
 */
using System.Collections.Generic;

using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal class TodoConstants
    {
        #region Fields

        internal const string FeatureName = "To-do";

        internal const string PersonalWebHost = "to-do.live.com";

        internal const string BusinessWebHost = "to-do.office.com";

        #endregion

        #region Names
        internal const string Body = "body";

        internal const string Categories = "categories";

        internal const string CheckedDateTime = "checkedDateTime";

        internal const string CheckListItems = "checkListItems";

        internal const string Content = "content";

        internal const string ContentType = "contentType";

        internal const string CreatedDateTime = "createdDateTime";

        internal const string DisplayName = "displayName";

        internal const string DueDateTime = "dueDateTime";

        internal const string DueDateTimeCriteria = "dueDateTimeCriteria";

        internal const string Id = "id";

        internal const string Importance = "importance";

        internal const string IsChecked = "isChecked";

        internal const string IsOwner = "isOwner";

        internal const string IsReminderOn = "isReminderOn";

        internal const string IsShared = "isShared";

        internal const string MatchCriteria = "matchCriteria";

        internal const string Name = "name";

        internal const string Planned = "planned";

        internal const string StartDateTime = "startDateTime";

        internal const string StartDateTimeCriteria = "startDateTimeCriteria";

        internal const string Status = "status";

        internal const string Task = "task";

        internal const string TaskListId = "taskListId";

        internal const string TaskListTitle = "taskListTitle";

        internal const string TaskWebUrl = "taskWebUrl";

        internal const string Title = "title";

        internal const string TitleContains = "titleContains";

        internal const string WellknownListName = "wellknownListName";
        #endregion

        #region Public API

        /// <summary>
        /// Only the four listed field names have labels, and TaskListId and TaskListTitle share the
        /// same task-list label; the indexer throws KeyNotFoundException for any other name, while
        /// TryGetValue returns false.
        /// </summary>
        internal static IReadOnlyDictionary<string, string> FieldDefaultNames { get; } = new Dictionary<string, string>()
        {
            { CheckListItems, Resources.CheckListItemsLabel },
            { TaskListId, Resources.TodoTaskListLabel },
            { TaskWebUrl, Resources.ToDoLinkLabel },
            { TaskListTitle, Resources.TodoTaskListLabel },
        };

        /// <summary>
        /// Covers High, Normal and Low only; lookups for any other value behave like those on
        /// FieldDefaultNames.
        /// </summary>
        internal static IReadOnlyDictionary<EmjTodoImportance, string> ImportanceDefaultNames { get; } = new Dictionary<EmjTodoImportance, string>()
        {
            { EmjTodoImportance.High, Resources.ImportanceHighLabel },
            { EmjTodoImportance.Normal, Resources.ImportanceNormalLabel },
            { EmjTodoImportance.Low, Resources.ImportanceLowLabel },
        };

        /// <summary>
        /// One label for each of the five listed status values.
        /// </summary>
        internal static IReadOnlyDictionary<EmjTodoStatus, string> StatusDefaultNames { get; } = new Dictionary<EmjTodoStatus, string>()
        {
            { EmjTodoStatus.NotStarted, Resources.StatusNotStartedLabel },
            { EmjTodoStatus.InProgress, Resources.StatusInProgressLabel },
            { EmjTodoStatus.Completed, Resources.StatusCompletedLabel },
            { EmjTodoStatus.WaitingOnOthers, Resources.StatusWaitingOnOthersLabel },
            { EmjTodoStatus.Deferred, Resources.StatusDeferredLabele },
        };
        #endregion
    }
}
