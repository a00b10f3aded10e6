using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;

using Newtonsoft.Json;

using Task = System.Threading.Tasks.Task;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class TodoQueryOptions : BaseQueryRequestOptions<TodoPreviewTask>
    {
        #region Public APIs

        /// <summary>
        /// Enum compared with !=, so reassigning the same value is silent; it starts at the enum's
        /// zero value because m_matchCriteria has no initializer.
        /// </summary>
        [DataMember(Name = TodoConstants.MatchCriteria)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjMatchCriteria>))]
        public EmjMatchCriteria MatchCriteria
        {
            get => m_matchCriteria;
            set
            {
                if (m_matchCriteria != value)
                {
                    m_matchCriteria = value;
                    NotifyPropertyChanged(nameof(MatchCriteria));
                }
            }
        }

        [DataMember(Name = nameof(TitleContainsEnabled))]
        public bool TitleContainsEnabled { get; set; }

        /// <summary>
        /// String != compares contents ordinally, so assigning an equal but different string
        /// instance raises no notification; it starts as String.Empty rather than null.
        /// </summary>
        [DataMember(Name = TodoConstants.TitleContains)]
        public string TitleContains
        {
            get => m_titleContains;
            set
            {
                if (m_titleContains != value)
                {
                    m_titleContains = value;
                    NotifyPropertyChanged(nameof(TitleContains));
                }
            }
        }

        [DataMember(Name = nameof(StartDateEnabled))]
        public bool StartDateEnabled { get; set; }

        /// <summary>
        /// Compared by reference only: assigning a new BaseDateTimeRangeCriteria with the same
        /// contents still notifies, while changing fields inside the current instance raises
        /// nothing here.
        /// </summary>
        [DataMember(Name = TodoConstants.StartDateTimeCriteria)]
        public BaseDateTimeRangeCriteria StartDateTimeCriteria
        {
            get => m_startDateTimeCriteria;
            set
            {
                if (!Object.ReferenceEquals(m_startDateTimeCriteria, value))
                {
                    m_startDateTimeCriteria = value;
                    NotifyPropertyChanged(nameof(StartDateTimeCriteria));
                }
            }
        }

        [DataMember(Name = nameof(DueDateEnabled))]
        public bool DueDateEnabled { get; set; }

        /// <summary>
        /// Same reference-based change test as StartDateTimeCriteria, over its own separate default
        /// instance.
        /// </summary>
        [DataMember(Name = TodoConstants.DueDateTimeCriteria)]
        public BaseDateTimeRangeCriteria DueDateTimeCriteria
        {
            get => m_dueDateTimeCriteria;
            set
            {
                if (!Object.ReferenceEquals(m_dueDateTimeCriteria, value))
                {
                    m_dueDateTimeCriteria = value;
                    NotifyPropertyChanged(nameof(DueDateTimeCriteria));
                }
            }
        }

        /// <summary>
        /// Nullable enum with the lifted != operator, so going from null to a value or back
        /// notifies, and null-to-null assignment stays silent.
        /// </summary>
        [DataMember(Name = TodoConstants.Importance)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjTodoImportance>))]
        public EmjTodoImportance? Importance
        {
            get => m_importance;
            set
            {
                if (m_importance != value)
                {
                    m_importance = value;
                    NotifyPropertyChanged(nameof(Importance));
                }
            }
        }

        /// <summary>
        /// Same nullable comparison as Importance.
        /// </summary>
        [DataMember(Name = TodoConstants.Status)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjTodoStatus>))]
        public EmjTodoStatus? Status
        {
            get => m_status;
            set
            {
                if (m_status != value)
                {
                    m_status = value;
                    NotifyPropertyChanged(nameof(Status));
                }
            }
        }

        #endregion

        #region Private members
        /// <summary>
        /// Initial state of a new query: empty title text and two distinct criteria objects, so the
        /// start and due ranges never share an instance by default and are non-null until someone
        /// assigns null.
        /// </summary>
        private string m_titleContains = String.Empty;
        private BaseDateTimeRangeCriteria m_startDateTimeCriteria = new BaseDateTimeRangeCriteria();
        private BaseDateTimeRangeCriteria m_dueDateTimeCriteria = new BaseDateTimeRangeCriteria();
        private EmjMatchCriteria m_matchCriteria;
        private EmjTodoImportance? m_importance;
        private EmjTodoStatus? m_status;
        #endregion
    }

    /// <summary>
    /// A to-do task built on BaseItem. String members use static Object.Equals, which accepts null
    /// on either side, and nullable value members use the lifted != operator.
    /// </summary>
    [DataContract]
    public class TodoTask : BaseItem
    {
        #region Public APIs

        [DataMember(Name = TodoConstants.Title)]
        public string Title
        {
            get => m_title;
            set
            {
                // Static Object.Equals returns true for two nulls and otherwise compares the
                // strings by content, so null-to-null and equal-text assignments do not notify.
                if (!Object.Equals(m_title, value))
                {
                    m_title = value;
                    NotifyPropertyChanged(nameof(Title));
                }
            }
        }

        [DataMember(Name = TodoConstants.TaskListId)]
        public string TaskListId
        {
            get => m_taskListId;
            set
            {
                if (!Object.Equals(m_taskListId, value))
                {
                    m_taskListId = value;
                    NotifyPropertyChanged(nameof(TaskListId));
                }
            }
        }

        [DataMember(Name = TodoConstants.Body)]
        public TodoBody Body
        {
            get => m_body;
            set
            {
                if (m_body != value)
                {
                    m_body = value;
                    NotifyPropertyChanged(nameof(Body));
                }
            }
        }

        [DataMember(Name = TodoConstants.Categories)]
        public IEnumerable<string> Categories
        {
            get => m_categories;
            set
            {
                // The change test is delegated to EnumerableEqualityUtilities.Equals rather than a
                // reference check; the setter stores the passed sequence itself, so later changes
                // inside that collection never pass through this setter and raise no notification.
                if (!EnumerableEqualityUtilities.Equals<string>(m_categories, value, null, false))
                {
                    m_categories = value;
                    NotifyPropertyChanged(nameof(Categories));
                }
            }
        }

        [DataMember(Name = TodoConstants.Status)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjTodoStatus>))]
        public EmjTodoStatus? Status
        {
            get => m_status;
            set
            {
                if (m_status != value)
                {
                    m_status = value;
                    NotifyPropertyChanged(nameof(Status));
                }
            }
        }

        [DataMember(Name = TodoConstants.Importance)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjTodoImportance>))]
        public EmjTodoImportance? Importance
        {
            get => m_importance;
            set
            {
                if (m_importance != value)
                {
                    m_importance = value;
                    NotifyPropertyChanged(nameof(Importance));
                }
            }
        }

        [DataMember(Name = TodoConstants.IsReminderOn)]
        public bool? IsReminderOn
        {
            get => m_isReminderOn;
            set
            {
                if (m_isReminderOn != value)
                {
                    m_isReminderOn = value;
                    NotifyPropertyChanged(nameof(IsReminderOn));
                }
            }
        }

        [DataMember(Name = TodoConstants.CreatedDateTime)]
        public DateTimeOffset? CreatedDateTime
        {
            get => m_createdDateTime;
            set
            {
                if (m_createdDateTime != value)
                {
                    m_createdDateTime = value;
                    NotifyPropertyChanged(nameof(CreatedDateTime));
                }
            }
        }

        /// <summary>
        /// Backed by m_startDate. DateTimeOffset? != compares instants, so assigning 10:00+02:00
        /// over 08:00+00:00 counts as no change and raises nothing; the same holds for
        /// CreatedDateTime and DueDateTime.
        /// </summary>
        [DataMember(Name = TodoConstants.StartDateTime)]
        public DateTimeOffset? StartDateTime
        {
            get => m_startDate;
            set
            {
                if (m_startDate != value)
                {
                    m_startDate = value;
                    NotifyPropertyChanged(nameof(StartDateTime));
                }
            }
        }

        [DataMember(Name = TodoConstants.DueDateTime)]
        public DateTimeOffset? DueDateTime
        {
            get => m_dueDate;
            set
            {
                if (m_dueDate != value)
                {
                    m_dueDate = value;
                    NotifyPropertyChanged(nameof(DueDateTime));
                }
            }
        }

        #endregion

        #region Private members

        private string m_title;
        private string m_taskListId;
        private TodoBody m_body;
        private IEnumerable<string> m_categories;
        private DateTimeOffset? m_createdDateTime;
        private DateTimeOffset? m_startDate;
        private DateTimeOffset? m_dueDate;
        private EmjTodoStatus? m_status;
        private EmjTodoImportance? m_importance;
        /// <summary>
        /// The only nullable field in this class given a non-null start: a new task reports
        /// IsReminderOn as false, not null, until it is set.
        /// </summary>
        private bool? m_isReminderOn = false;

        #endregion
    }

    [DataContract]
    public class TodoTaskData : ObservableModel
    {
        #region Public APIs

        [DataMember(Name = TodoConstants.Task)]
        public TodoTask Task
        {
            get => m_todoTask;
            set
            {
                if (!Object.ReferenceEquals(m_todoTask, value))
                {
                    m_todoTask = value;
                    NotifyPropertyChanged(nameof(Task));
                }
            }
        }

        [DataMember(Name = TodoConstants.CheckListItems)]
        public IEnumerable<TodoCheckItem> CheckItems
        {
            get => m_checkItems;
            set
            {
                if (!EnumerableEqualityUtilities.Equals<TodoCheckItem>(m_checkItems, value, null, false))
                {
                    m_checkItems = value;
                    NotifyPropertyChanged(nameof(CheckItems));
                }
            }
        }
        #endregion

        #region Private members

        private TodoTask m_todoTask;
        private IEnumerable<TodoCheckItem> m_checkItems;
        #endregion
    }

    /// <summary>
    /// A to-do task list. Its serialized members are the display name, ownership and sharing flags
    /// and the well-known list name, besides what BaseItem adds.
    /// </summary>
    [DataContract]
    public class TodoTaskList : BaseItem
    {
        /// <summary>
        /// Computed on each read from the BaseItem Id and kept out of serialization by
        /// IgnoreDataMember; IsDynamicList calls StartsWith on that Id directly, so reading this on
        /// a list whose Id is null throws NullReferenceException.
        /// </summary>
        [IgnoreDataMember]
        public bool IsDynamic => TodoTaskListUtilities.IsDynamicList(Id);

        [DataMember(Name = TodoConstants.DisplayName)]
        public string DisplayName
        {
            get => m_displayName;
            set
            {
                if (!Object.Equals(m_displayName, value))
                {
                    m_displayName = value;
                    NotifyPropertyChanged(nameof(DisplayName));
                }
            }
        }

        [DataMember(Name = TodoConstants.IsOwner)]
        public bool? IsOwner
        {
            get => m_isOwner;
            set
            {
                if (m_isOwner != value)
                {
                    m_isOwner = value;
                    NotifyPropertyChanged(nameof(IsOwner));
                }
            }
        }

        [DataMember(Name = TodoConstants.IsShared)]
        public bool? IsShared
        {
            get => m_isShared;
            set
            {
                if (m_isShared != value)
                {
                    m_isShared = value;
                    NotifyPropertyChanged(nameof(IsShared));
                }
            }
        }

        [DataMember(Name = TodoConstants.WellknownListName)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjTodoWellKnownListName>))]
        public EmjTodoWellKnownListName? WellKnownListName
        {
            get => m_wellKnownListName;
            set
            {
                if (m_wellKnownListName != value)
                {
                    m_wellKnownListName = value;
                    NotifyPropertyChanged(nameof(WellKnownListName));
                }
            }
        }

        #region Private members
        private string m_displayName;
        private EmjTodoWellKnownListName? m_wellKnownListName;
        private bool? m_isOwner;
        private bool? m_isShared; 
        #endregion
    }

    /// <summary>
    /// Recognises the reserved list ids. All four fixed ids begin with c_dynamicListPrefix, so any
    /// id accepted by IsMyTasksList, IsSharedWithMeList, IsImportantList or IsPlannedList is also
    /// accepted by IsDynamicList.
    /// </summary>
    internal static class TodoTaskListUtilities
    {
        /// <summary>
        /// Verbatim strings: the prefix is two characters, a tilde and a backslash, and "~\0" below
        /// is three characters ending in the digit zero, not a null character.
        /// </summary>
        internal const string c_dynamicListPrefix = @"~\";
        internal static readonly string c_dynamicListMyTasksId = @"~\0";
        internal static readonly string c_dynamicListSharedWithMeId = @"~\1";
        internal static readonly string c_dynamicListImportantId = @"~\importance";
        internal static readonly string c_dynamicListPlannedId = @"~\planned";

        /// <summary>
        /// Prefix test: "~\planned" gives true, and an id without the leading tilde and backslash
        /// gives false.
        /// </summary>
        internal static bool IsDynamicList(string planId)
        {
            return planId.StartsWith(c_dynamicListPrefix);
        }

        /// <summary>
        /// Exact match through string ==, which compares ordinally and case-sensitively, so
        /// "~\Planned" would not satisfy IsPlannedList; the three checks below work the same way.
        /// </summary>
        internal static bool IsMyTasksList(string planId)
        {
            return planId == c_dynamicListMyTasksId;
        }

        internal static bool IsSharedWithMeList(string planId)
        {
            return planId == c_dynamicListSharedWithMeId;
        }

        internal static bool IsImportantList(string planId)
        {
            return planId == c_dynamicListImportantId;
        }

        internal static bool IsPlannedList(string planId)
        {
            return planId == c_dynamicListPlannedId;
        }
    }
}
