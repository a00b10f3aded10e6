/*
 * Converts Microsoft Graph to-do lists, tasks and checklist items into the client's own task
 * models and builds the fixed virtual lists shown alongside real ones. It also derives the default
 * send-to query, the planned sort order and web links for tasks and lists. Start and due dates
 * share one path that reduces a date-time to a local calendar day before wrapping it with the
 * local time zone. The web link builders depend on the host chosen from the client's credential
 * type. The members keep no shared state.
 */
using Microsoft.Graph.Models;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.Wildcat.RestClient.Properties;
using Elnerex.Wildcat.RestClient.RemoteData.O365Int;
using Elnerex.Wildcat.RestClient.RemoteFiles;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Defines the <see cref="TodoTaskUtilities" />.
    /// </summary>
    internal static class TodoTaskUtilities
    {
        /// <summary>
        /// Builds a <see cref="DateTimeTimeZone"/> based on the specified <see cref="DateTimeOffset"/>.
        /// </summary>
        /// <param name="dateTimeOffset">The date time with timezone to build from.</param>
        /// <returns>Returns a <see cref="DateTimeTimeZone"/> which best represents the specifed date time.</returns>
        internal static DateTimeTimeZone BuildStartDate(DateTimeOffset dateTimeOffset)
        {
            // Start dates follow exactly the same day-only rules as due dates.
            return BuildDueDate(dateTimeOffset);
        }

        /// <summary>
        /// Builds a <see cref="DateTimeTimeZone"/> based on the specified <see cref="DateTime"/>.
        /// </summary>
        /// <param name="dateTime">The date time to build from.</param>
        /// <returns>Returns a <see cref="DateTimeTimeZone"/> which best represents the specifed date time.</returns>
        internal static DateTimeTimeZone BuildStartDate(DateTime dateTime)
        {
            return BuildDueDate(dateTime);
        }

        /// <summary>
        /// Builds a <see cref="DateTimeTimeZone"/> based on the specified <see cref="DateTimeOffset"/>.
        /// </summary>
        /// <param name="dateTimeOffset">The date time with timezone to build from.</param>
        /// <returns>Returns a <see cref="DateTimeTimeZone"/> which best represents the specifed date time.</returns>
        internal static DateTimeTimeZone BuildDueDate(DateTimeOffset dateTimeOffset)
        {
            // The offset is turned into local clock time first, so the day kept below is the local
            // day rather than the day in the offset's own zone.
            return BuildDueDate(dateTimeOffset.LocalDateTime);
        }

        /// <summary>
        /// Builds a <see cref="DateTimeTimeZone"/> based on the specified <see cref="DateTime"/>.
        /// </summary>
        /// <param name="dateTime">The date time to build from.</param>
        /// <returns>Returns a <see cref="DateTimeTimeZone"/> which best represents the specifed date time.</returns>
        internal static DateTimeTimeZone BuildDueDate(DateTime dateTime)
        {
            dateTime = dateTime.UtcToLocalTime();
            // Time of day is dropped and the kind cleared, so a value of 23:45 becomes 00:00 of
            // that same day. The Unspecified kind lets the local zone passed next define what that
            // wall-clock value means.
            dateTime = DateTime.SpecifyKind(dateTime.Date, DateTimeKind.Unspecified);
            return dateTime.ToDateTimeTimeZone(TimeZoneInfo.Local);
        }

        internal static TodoTaskList BuildMyTasksList(RemoteUser currentUser)
        {
            return new TodoTaskList
            {
                Id = TodoTaskListUtilities.c_dynamicListMyTasksId,
                DisplayName = Resources.MyTasksLabel,
                IsShared = false,
            };
        }

        internal static TodoTaskList BuildSharedWithMeList(RemoteUser currentUser)
        {
            return new TodoTaskList
            {
                Id = TodoTaskListUtilities.c_dynamicListSharedWithMeId,
                DisplayName = Resources.SharedWithMe,
                IsShared = false,
            };
        }

        internal static TodoTaskList BuildImportantList(RemoteUser currentUser)
        {
            return new TodoTaskList
            {
                Id = TodoTaskListUtilities.c_dynamicListImportantId,
                DisplayName = Resources.ImportantLabel,
                IsShared = false,
            };
        }

        internal static TodoTaskList BuildPlannedList(RemoteUser currentUser)
        {
            return new TodoTaskList
            {
                Id = TodoTaskListUtilities.c_dynamicListPlannedId,
                DisplayName = Resources.PlannedLabel,
                IsShared = false,
            };
        }

        /// <summary>
        /// Orders by due date, then breaks ties by start date, title and list id. Tasks with no due
        /// date sort ahead of dated ones under the default nullable comparer. The result is a
        /// deferred query, so it is sorted again each time it is enumerated.
        /// </summary>
        internal static IEnumerable<TodoTask> SortPlannedTasks(IEnumerable<TodoTask> tasks)
        {
            return tasks.OrderBy(t => t.DueDateTime)
                .ThenBy(t => t.StartDateTime)
                .ThenBy(t => t.Title)
                .ThenBy(t => t.TaskListId);
        }

        /// <summary>
        /// Copies identity, ownership and sharing flags and maps Graph's well-known list name onto
        /// the client enum. The shown code always returns a new list despite the nullable return
        /// type.
        /// </summary>
        internal static TodoTaskList? BuildTaskListFromGraphTaskList(Microsoft.Graph.Models.TodoTaskList list)
        {
            var todoList = new TodoTaskList
            {
                Id = list.Id,
                DisplayName = list.DisplayName,
                IsOwner = list.IsOwner,
                IsShared = list.IsShared,
                WellKnownListName = list.WellknownListName.MapNullable<EmjTodoWellKnownListName, WellknownListName>(),
            };
            return todoList;
        }

        /// <summary>
        /// The list id comes from the caller, not from the Graph task, so the task must be passed
        /// with the id of the list it was read from.
        /// </summary>
        internal static TodoTask? BuildTaskFromGraphTask(Microsoft.Graph.Models.TodoTask task, string taskListId)
        {
            var td = new TodoTask
            {
                Id = task.Id,
                Title = task.Title,
                TaskListId = taskListId,
            };

            // A body object is always created; when Graph sends no body, its content and content
            // type are null.
            td.Body = new TodoBody
            {
                Content = task.Body?.Content,
                ContentType = task.Body?.ContentType.MapNullable<EmjContentType, BodyType>(),
            };

            td.Categories = task.Categories;
            td.Status = task.Status.MapNullable<EmjTodoStatus, Microsoft.Graph.Models.TaskStatus>();
            td.Importance = task.Importance.MapNullable<EmjTodoImportance, Importance>();
            td.IsReminderOn = task.IsReminderOn;
            td.CreatedDateTime = task.CreatedDateTime;
            // Missing start or due dates stay null; present ones are converted from Graph's
            // date-and-zone pair to an offset.
            td.StartDateTime = task.StartDateTime?.ToDateTimeOffset();
            td.DueDateTime = task.DueDateTime?.ToDateTimeOffset();

            return td;
        }
        internal static TodoCheckItem? BuildCheckItemFromGraphCheckItem(ChecklistItem checkItem)
        {
            return new TodoCheckItem
            {
                Id = checkItem.Id,
                DisplayName = checkItem.DisplayName,
                IsChecked = checkItem.IsChecked,
                CreatedDateTime = checkItem.CreatedDateTime,
                CheckedDateTime = checkItem.CheckedDateTime,
            };
        }

        /// <summary>
        /// Mappings come from the send-to variants marked as mapped by default, each paired with
        /// the first of its topic field variants. A default variant with no topic field variants
        /// would make First throw.
        /// </summary>
        internal static TodoQuery BuildDefaultSendToQuery(string taskListId)
        {
            var query = new TodoQuery()
            {
                Name = Resources.SendToCommand,
                TaskListId = taskListId,
                Mappings = new ObservableCollectionImpl<BaseFieldMapping>(TodoTaskMapping.c_sendToVariants.Value.Where(v => v.IsMappedDefault).Select(v => new BaseFieldMapping()
                {
                    FieldId = v.FieldId,
                    TopicField = v.TopicFieldVariants.First(),
                }).ToList()),
                QueryType = EmjBaseQueryType.SendTo,
            };
            return query;
        }

        /// <summary>
        /// Personal and business credentials each get their own web host; any other credential type
        /// leaves the host empty.
        /// </summary>
        internal static string GetWebHost(IBaseDataClientBase client)
        {
            string host = string.Empty;
            switch (client.CredentialType)
            {
                case EmjCredentialType.Personal:
                    host = "to-do.live.com";
                    break;
                case EmjCredentialType.Business:
                    host = "to-do.office.com";
                    break;
            }
            return host;
        }

        /// <summary>
        /// The link uses the https scheme, with the path tasks followed by the list id.
        /// </summary>
        internal static Uri BuildTaskListWebUrl(IBaseDataClientBase client, string taskListId)
        {
            return new UriBuilder(Uri.UriSchemeHttps, GetWebHost(client))
                .AddPath("tasks")
                .AddPath(taskListId)
                .Uri;
        }

        /// <summary>
        /// Unlike the list link, a task link needs no list id: its path is tasks, id, the task id
        /// and then details.
        /// </summary>
        internal static Uri BuildTaskWebUrl(IBaseDataClientBase client, string taskId)
        {
            return new UriBuilder(Uri.UriSchemeHttps, GetWebHost(client))
                .AddPath("tasks")
                .AddPath("id")
                .AddPath(taskId)
                .AddPath("details")
                .Uri;
        }
    }
}
