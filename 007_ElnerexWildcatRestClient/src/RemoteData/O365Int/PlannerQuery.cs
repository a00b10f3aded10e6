using Elnerex.IO.Utilities;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// A planner specific data query. Queries reference back to the source that created it.
    /// </summary>
    [DataContract]
    public class PlannerQuery : BaseQuery<PlannerQueryOptions>
    {
        #region MEMBERS

        /// <summary>
        /// Holds the group ID property.
        /// </summary>
        private string m_groupId = string.Empty;

        /// <summary>
        /// Holds the plan ID property.
        /// </summary>
        private string m_planId = string.Empty;

        /// <summary>
        /// Holds the Group By Field ID property.
        /// </summary>
        private string m_groupByFieldId = string.Empty;

        /// <summary>
        /// Holds the value of the "gtoup by enabled" property.
        /// </summary>
        private bool m_groupByEnabled;

        /// <summary>
        /// Holds the value of the "title contains enabled" property.
        /// </summary>
        private bool m_titleContainsEnabled;

        /// <summary>
        /// Holds the value of the "start date enabled" property.
        /// </summary>
        private bool m_startDateEnabled;

        /// <summary>
        /// Holds the value of the "due date enabled" property.
        /// </summary>
        private bool m_dueDateEnabled;
        #endregion

        #region PROPERTIES

        /// <summary>
        /// Gets or sets the group ID property of the query object. The group ID.
        /// </summary>
        [DataMember(Name = "groupId")]
        public string GroupId
        {
            get
            {
                return m_groupId;
            }
            set
            {
                // Null and empty both become string.Empty, so the stored group id is never null.
                string ValueAsString = string.IsNullOrEmpty(value) ? string.Empty : value;
                if (m_groupId != ValueAsString)
                {
                    m_groupId = ValueAsString;
                    NotifyPropertyChanged("GroupId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the plan ID property of the object.
        /// </summary>
        [DataMember(Name = "planId")]
        public string PlanId
        {
            get { return m_planId; }
            set
            {
                // Normalising null to empty keeps IsAllMyTasks true for both, and stops null to
                // empty from counting as a change.
                string valueAsString = string.IsNullOrEmpty(value) ? string.Empty : value;
                if (m_planId != valueAsString)
                {
                    m_planId = valueAsString;
                    NotifyPropertyChanged("PlanId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the group by field ID property of the object.
        /// </summary>
        [DataMember(Name = "groupByFieldId")]
        public string GroupByFieldId
        {
            get
            {
                return m_groupByFieldId;
            }
            set
            {
                // Only null is mapped to empty here; an empty string passes through unchanged.
                string valueAsString = value ?? string.Empty;
                if (m_groupByFieldId != valueAsString)
                {
                    m_groupByFieldId = valueAsString;
                    NotifyPropertyChanged("GroupByFieldId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the boolean value that controls whether group by is enabled.
        /// </summary>
        [DataMember(Name = "groupByEnabled")]
        public bool GroupByEnabled
        {
            get
            {
                return m_groupByEnabled;
            }
            set
            {
                if (m_groupByEnabled != value)
                {
                    m_groupByEnabled = value;
                    NotifyPropertyChanged("GroupByEnabled");
                }
            }
        }

        /// <summary>
        /// Gets or sets the titleContainsEnabled flag.
        /// </summary>
        [DataMember(Name = "TitleContainsEnabled")]
        public bool TitleContainsEnabled
        {
            get { return m_titleContainsEnabled; }
            set
            {
                if (m_titleContainsEnabled != value)
                {
                    m_titleContainsEnabled = value;

                    // The flag is mirrored into Options when they exist; if Options is null only
                    // this query's copy changes and the two can drift.
                    if (Options != null)
                    {
                        Options.TitleContainsEnabled = value;
                    }
                    NotifyPropertyChanged("TitleContainsEnabled");
                }
            }
        }

        /// <summary>
        /// Gets or sets the startDateEnabled flag.
        /// </summary>
        [DataMember(Name = "StartDateEnabled")]
        public bool StartDateEnabled
        {
            get { return m_startDateEnabled; }
            set
            {
                if (m_startDateEnabled != value)
                {
                    m_startDateEnabled = value;

                    if (Options != null)
                    {
                        Options.StartDateEnabled = value;

                        // The date adjustments run only when the filter is switched on; switching
                        // off leaves the criteria as they were.
                        if (value)
                        {
                            // An "On" criterion with neither bound set has no day, so it is filled
                            // with today's date; for example on 5 May both From and To become 5
                            // May.
                            if (Options.StartDateTimeCriteria != null
                                    && Options.StartDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom
                                    && !Options.StartDateTimeCriteria.From.HasValue
                                    && !Options.StartDateTimeCriteria.To.HasValue)
                            {
                                // start date is enabled, force start date
                                // to 'On' if user hasn't selected
                                DateTime today = DateTime.Today;

                                Options.StartDateTimeCriteria.From = today;
                                Options.StartDateTimeCriteria.To = today;
                            }

                            // Ensure that when switching back to Start Date, our
                            // criteria meets any of the following: 

                            // 1) Due Date >= Start Date
                            // 2) Null Due Date
                            // 3) Null Start Date

                            if (Options.DueDateEnabled
                                && Options.StartDateTimeCriteria != null
                                && Options.DueDateTimeCriteria != null)
                            {
                                // Only the start From bound is used as the floor; the start To
                                // bound plays no part in the correction.
                                if (Options.StartDateTimeCriteria.From.HasValue)
                                {
                                    if (Options.DueDateTimeCriteria.From.HasValue)
                                    {
                                        // Compared by date only, so a due time earlier on the same
                                        // day as the start is left alone.
                                        if (Options.DueDateTimeCriteria.From.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                        {
                                            // Raising a due From that falls before the start keeps
                                            // the due range from opening before the start.
                                            Options.DueDateTimeCriteria.From = Options.StartDateTimeCriteria.From.Value;
                                        }
                                    }
                                }

                                if (Options.StartDateTimeCriteria.From.HasValue)
                                {
                                    if (Options.DueDateTimeCriteria.To.HasValue)
                                    {
                                        // A due To before the start is lifted to the start date,
                                        // so a start of 10 May and a due To of 8 May becomes a due
                                        // To of 10 May.
                                        if (Options.DueDateTimeCriteria.To.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                        {
                                            Options.DueDateTimeCriteria.To = Options.StartDateTimeCriteria.From.Value;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // The event is raised after the Options are changed, so handlers see the
                    // adjusted criteria.
                    NotifyPropertyChanged("StartDateEnabled");
                }
            }
        }

        /// <summary>
        /// Gets or sets the dueDateEnabled flag.
        /// </summary>
        [DataMember(Name = "DueDateEnabled")]
        public bool DueDateEnabled
        {
            get { return m_dueDateEnabled; }
            set
            {
                if (m_dueDateEnabled != value)
                {
                    m_dueDateEnabled = value;

                    if (Options != null)
                    {
                        Options.DueDateEnabled = value;

                        // The same rules as StartDateEnabled, applied when the due filter is
                        // switched on; only the due bounds are ever moved.
                        if (value)
                        {
                            if (Options.DueDateTimeCriteria != null
                                && Options.DueDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom
                                && !Options.DueDateTimeCriteria.From.HasValue
                                && !Options.DueDateTimeCriteria.To.HasValue)
                            {
                                // due date is enabled, force due date
                                // to 'On' if user hasn't selected
                                DateTime today = DateTime.Today;

                                Options.DueDateTimeCriteria.From = today;
                                Options.DueDateTimeCriteria.To = today;
                            }

                            // Ensure that when switching back to Due Date, our
                            // criteria meets any of the following: 

                            // 1) Due Date >= Start Date
                            // 2) Null Due Date
                            // 3) Null Start Date

                            if (Options.StartDateEnabled
                                && Options.StartDateTimeCriteria != null
                                && Options.DueDateTimeCriteria != null)
                            {
                                if (Options.StartDateTimeCriteria.From.HasValue)
                                {
                                    if (Options.DueDateTimeCriteria.From.HasValue)
                                    {
                                        if (Options.DueDateTimeCriteria.From.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                        {
                                            Options.DueDateTimeCriteria.From = Options.StartDateTimeCriteria.From.Value;
                                        }
                                    }
                                }

                                if (Options.StartDateTimeCriteria.From.HasValue)
                                {
                                    if (Options.DueDateTimeCriteria.To.HasValue)
                                    {
                                        if (Options.DueDateTimeCriteria.To.Value.Date < Options.StartDateTimeCriteria.From.Value.Date)
                                        {
                                            Options.DueDateTimeCriteria.To = Options.StartDateTimeCriteria.From.Value;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    NotifyPropertyChanged("DueDateEnabled");
                }
            }
        }

        /// <summary>
        /// Used to check if this is an all my task plan.
        /// </summary>
        [IgnoreDataMember]
        public bool IsAllMyTasks { get { return string.IsNullOrEmpty(m_planId); } }
        #endregion

        /// <summary>
        /// Allows us to notify clients of property changes. Use the CallerMemberName attribute (requires .Net 4.5).
        /// We want to use this to notify clients of the IsAllMyTasks property when the plan id is changed.
        /// </summary>
        /// <param name="propertyName">Allows us to see who called this method.</param>
        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The base event is raised first, then IsAllMyTasks, because that value comes from the
            // plan id.
            base.NotifyPropertyChanged(propertyName);
            if (propertyName == "PlanId")
            {
                // Re-enters this override with "IsAllMyTasks", which does not match "PlanId", so
                // the recursion stops after one step.
                NotifyPropertyChanged("IsAllMyTasks");
            }
        }
    }
}
