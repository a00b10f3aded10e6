using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract()]
    public class TodoBody : BaseBody
    {
        public TodoBody() { }
    }

    [DataContract()]
    public class TodoCheckItem : BaseItem
    {
        /// <summary>
        /// All four fields are nullable and start as null, so an item whose JSON lacks a value
        /// keeps null rather than false or a default date.
        /// </summary>
        private string m_displayName = null;
        private bool? m_isChecked = null;
        private DateTimeOffset? m_createDateTime = null;
        private DateTimeOffset? m_checkedDateTime = null;

        [DataMember(Name = "displayName")]
        public string DisplayName
        {
            get { return m_displayName; }
            set
            {
                // Strings are compared by value, so assigning an equal string raises no
                // notification.
                if (m_displayName != value)
                {
                    m_displayName = value;
                    NotifyPropertyChanged("DisplayName");
                }
            }
        }

        [DataMember(Name = "isChecked")]
        public bool? IsChecked
        {
            get { return m_isChecked; }
            set
            {
                // With nullable comparison, null and false are different, so changing null to
                // false stores the value and notifies.
                if (m_isChecked != value)
                {
                    m_isChecked = value;
                    NotifyPropertyChanged("IsChecked");
                }
            }
        }
        /// <summary>
        /// The serialized name is "createdDateTime", but the backing field is m_createDateTime.
        /// </summary>
        [DataMember(Name = "createdDateTime")]
        public DateTimeOffset? CreatedDateTime
        {
            get { return m_createDateTime; }
            set
            {
                // DateTimeOffset equality compares instants, so 10:00+02:00 replacing 08:00+00:00
                // counts as equal and the new offset is not stored.
                if (m_createDateTime != value)
                {
                    m_createDateTime = value;
                    NotifyPropertyChanged("CreatedDateTime");
                }
            }
        }
        [DataMember(Name = "checkedDateTime")]
        public DateTimeOffset? CheckedDateTime
        {
            get { return m_checkedDateTime; }
            set
            {
                if (m_checkedDateTime != value)
                {
                    m_checkedDateTime = value;
                    NotifyPropertyChanged("CheckedDateTime");
                }
            }
        }
    }

    [DataContract()]
    public class TodoQuery : BaseQuery<TodoQueryOptions>
    {
        /// <summary>
        /// The field starts as an empty string rather than null, matching how the setter normalizes
        /// input.
        /// </summary>
        private string m_taskListId = string.Empty;

        [DataMember(Name = "taskListId")]
        public string TaskListId
        {
            get
            {
                return m_taskListId;
            }

            set
            {
                // Null and "" both become an empty string, so assigning null when the field is
                // already empty raises no notification.
                var newValue = string.IsNullOrEmpty(value) ? string.Empty : value;
                if (m_taskListId != newValue)
                {
                    m_taskListId = newValue;
                    NotifyPropertyChanged("TaskListId");
                }
            }
        }

        private bool m_tileContainsEnabled = false;
        [DataMember(Name = "TitleContainsEnabled")]
        public bool TitleContainsEnabled
        {
            get
            {
                return m_tileContainsEnabled;
            }
            set
            {
                if (m_tileContainsEnabled != value)
                {
                    m_tileContainsEnabled = value;
                    // If Options is null, only the local flag changes.
                    if (Options != null)
                    {
                        Options.TitleContainsEnabled = value;
                    }
                    NotifyPropertyChanged("TitleContainsEnabled");
                }
            }
        }

        /* These value are also defined and managed in TodoQueryOptions but it needs to be here to 
         * bind in the XAML as any direct update to the Options.* properties will not update the XAML 
         * bound UI elemenst so the control gets disabled but checked and it becomes impossible to untick 
         * as you then need to tick it before then able to untick I.e. Two clicks on the check box to begin with.
         */
        private bool m_startDateEnabled = false;
        /// <summary>
        /// The Options flag is set before the date adjustments below, and the notification comes
        /// last, so bound views see the adjusted values.
        /// </summary>
        [DataMember(Name = "StartDateEnabled")]
        public bool StartDateEnabled
        {
            get
            {
                return m_startDateEnabled;
            }
            set
            {
                if (m_startDateEnabled != value)
                {
                    m_startDateEnabled = value;
                    if (Options != null)
                    {
                        Options.StartDateEnabled = value;
                        if (value)
                        {
                            // A Custom range with neither bound set is seeded with today's local
                            // midnight for both From and To. For example, enabling the filter
                            // gives a one-day range covering today.
                            if(Options.StartDateTimeCriteria != null && Options.StartDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom) 
                            {
                                if (!Options.StartDateTimeCriteria.From.HasValue && !Options.StartDateTimeCriteria.To.HasValue)
                                {
                                    var todaysDate = DateTime.Today;
                                    Options.StartDateTimeCriteria.From = todaysDate;
                                    Options.StartDateTimeCriteria.To = todaysDate;
                                }
                            }
                            // Dates are only adjusted when both filters are on, because only then
                            // can the two ranges conflict.
                            if (Options.DueDateEnabled && Options.StartDateTimeCriteria != null && Options.DueDateTimeCriteria != null)
                            {
                                if (Options.StartDateTimeCriteria.From != null && Options.DueDateTimeCriteria.From != null)
                                {
                                    // Only calendar dates are compared. For example, if start From
                                    // is the 5th at 09:00 and due From is the 3rd, due From
                                    // becomes the 5th at 09:00. If due From were the 5th at 08:00,
                                    // it would stay unchanged.
                                    if (Options.DueDateTimeCriteria.From.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                    {
                                        Options.DueDateTimeCriteria.From = Options.StartDateTimeCriteria.From.Value;
                                    }
                                }
                                // Due To is checked against start From, not start To, so a due
                                // range ending before the start range begins is moved up to the
                                // start date.
                                if (Options.StartDateTimeCriteria.From != null && Options.DueDateTimeCriteria.To != null)
                                {
                                    if (Options.DueDateTimeCriteria.To.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                    {
                                        Options.DueDateTimeCriteria.To = Options.StartDateTimeCriteria.From.Value;
                                    }
                                }
                            }
                        }
                    }
                    NotifyPropertyChanged("StartDateEnabled");
                }
            }
        }
        private bool m_dueDateEnabled = false;
        [DataMember(Name = "DueDateEnabled")]
        public bool DueDateEnabled
        {
            get
            {
                return m_dueDateEnabled;
            }
            set
            {
                if (m_dueDateEnabled != value)
                {
                    m_dueDateEnabled = value;
                    if (Options != null)
                    {
                        Options.DueDateEnabled = value;
                        if (value)
                        {
                            // This mirrors the StartDateEnabled setter, seeding an empty Custom
                            // due range with today.
                            if (Options.DueDateTimeCriteria != null && Options.DueDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom)
                            {
                                if (!Options.DueDateTimeCriteria.From.HasValue && !Options.DueDateTimeCriteria.To.HasValue)
                                {
                                    var todaysDate = DateTime.Today;
                                    Options.DueDateTimeCriteria.From = todaysDate;
                                    Options.DueDateTimeCriteria.To = todaysDate;
                                }
                            }
                            // This reads Options.StartDateEnabled, which the StartDateEnabled
                            // setter keeps in step only while Options is present.
                            if (Options.StartDateEnabled && Options.StartDateTimeCriteria != null && Options.DueDateTimeCriteria != null)
                            {
                                if (Options.StartDateTimeCriteria.From != null && Options.DueDateTimeCriteria.From != null)
                                {
                                    // The same rule applies here as in the start setter: due dates
                                    // are never left on a calendar day before start From,
                                    // whichever filter is enabled second.
                                    if (Options.DueDateTimeCriteria.From.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                    {
                                        Options.DueDateTimeCriteria.From = Options.StartDateTimeCriteria.From.Value;
                                    }
                                }
                                if (Options.StartDateTimeCriteria.From != null && Options.DueDateTimeCriteria.To != null)
                                {
                                    if (Options.DueDateTimeCriteria.To.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                    {
                                        Options.DueDateTimeCriteria.To = Options.StartDateTimeCriteria.From.Value;
                                    }
                                }
                            }
                        }
                    }
                    NotifyPropertyChanged("DueDateEnabled");
                }
            }
        }
    }
    [DataContract()]
    public class TodoPreviewTask : BaseItem
    {
        private string m_taskListId = null;

        [DataMember(Name = "taskListId")]
        public string TaskListId
        {
            get
            {
                return m_taskListId;
            }
            set
            {
                // The notification fires only on a real change, so repeated assignments of the
                // same id do not refresh bound views.
                if (m_taskListId != value)
                {
                    m_taskListId = value;
                    NotifyPropertyChanged("TaskListId");
                }
            }
        }
    }
}
