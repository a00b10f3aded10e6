using Elnerex.IO.Utilities;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Query options for Planner queries.
    /// </summary>
    [DataContract]
    public class PlannerQueryOptions : BaseQueryRequestOptions<PlannerPreviewTask>
    {
        #region MEMBERS

        /// <summary>
        /// Holds the string that is being searched for.
        /// </summary>
        private string m_titleContains = string.Empty;

        /// <summary>
        /// Holds the value of the match criteria property.
        /// </summary>
        private EmjMatchCriteria m_matchCriteria;

        /// <summary>
        /// Holds the value of the start date time range criteria.
        /// </summary>
        private BaseDateTimeRangeCriteria m_startDateTimeCriteria = new BaseDateTimeRangeCriteria();

        /// <summary>
        /// Holds the value of the due date time range criteria.
        /// </summary>
        private BaseDateTimeRangeCriteria m_dueDateTimeCriteria = new BaseDateTimeRangeCriteria();

        /// <summary>
        /// Holds the value of the assignments property.
        /// </summary>
        private IEnumerable<string> m_assignments;

        /// <summary>
        /// Holds the value of the priority property.
        /// </summary>
        private BaseValueRangeCriteria<int> m_priority;

        #endregion

        #region PROPERTIES

        /// <summary>
        /// Gets or sets the match criteria for the assignments in the query. Set to any or all, defaults to all.
        /// </summary>
        [DataMember(Name = "matchCriteria")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjMatchCriteria>))]
        public EmjMatchCriteria MatchCriteria
        {
            // The converter with a default keeps an unknown match value from failing
            // deserialisation.
            get
            {
                // Unset, this holds the enum's default value, which the summary calls all.
                return m_matchCriteria;
            }
            set
            {
                if (m_matchCriteria != value)
                {
                    m_matchCriteria = value;
                    NotifyPropertyChanged("MatchCriteria");
                }
            }
        }

        /// <summary>
        /// Gets or sets the string that is being searched for.
        /// </summary>
        [DataMember(Name = "titleContains")]
        public string TitleContains
        {
            get
            {
                return m_titleContains;
            }
            set
            {
                // Null may be stored here, unlike the empty default the field starts with.
                if (m_titleContains != value)
                {
                    m_titleContains = value;
                    NotifyPropertyChanged("TitleContains");
                }
            }
        }

        /// <summary>
        /// Gets or sets the flag that determines if the TitleContains filter is enabled.
        /// </summary>
        [DataMember(Name = "TitleContainsEnabled")]
        public bool TitleContainsEnabled { get; set; } = false;

        /// <summary>
        /// Gets or sets the start date time criteria for the query. 
        /// </summary>
        [DataMember(Name = "startDateTimeCriteria")]
        public BaseDateTimeRangeCriteria StartDateTimeCriteria
        {
            get
            {
                return m_startDateTimeCriteria;
            }
            set
            {
                // Reference comparison: changing From or To inside the same criteria object raises
                // no event here.
                if (m_startDateTimeCriteria != value)
                {
                    m_startDateTimeCriteria = value;
                    NotifyPropertyChanged("StartDateTimeCriteria");
                }
            }
        }

        /// <summary>
        /// Gets or sets the flag that determines if the StartDate filter is enabled.
        /// </summary>
        [DataMember(Name = "StartDateEnabled")]
        public bool StartDateEnabled { get; set; } = false;

        /// <summary>
        /// Gets or sets the due date time criteria for the query. 
        /// </summary>
        [DataMember(Name = "dueDateTimeCriteria")]
        public BaseDateTimeRangeCriteria DueDateTimeCriteria
        {
            get
            {
                return m_dueDateTimeCriteria;
            }
            set
            {
                // Replacing the criteria with null is allowed and later checks in PlannerQuery
                // skip the date corrections when it is null.
                if (m_dueDateTimeCriteria != value)
                {
                    m_dueDateTimeCriteria = value;
                    NotifyPropertyChanged("DueDateTimeCriteria");
                }
            }
        }

        /// <summary>
        /// Gets or sets the flag that determines if the DueDate filter is enabled.
        /// </summary>
        [DataMember(Name = "DueDateEnabled")]
        public bool DueDateEnabled { get; set; } = false;

        /// <summary>
        /// Gets or sets the assignments in the query.
        /// </summary>
        [DataMember(Name = "assignments")]
        public IEnumerable<string> Assignments
        {
            get
            {
                return m_assignments;
            }
            set
            {
                // Assignments are compared by content, so a new list with the same ids raises no
                // event.
                if (!EnumerableEqualityUtilities.Equals(m_assignments, value))
                {
                    m_assignments = value;
                    NotifyPropertyChanged("Assignments");
                }
            }
        }

        /// <summary>
        /// Gets or sets the priority of the query. Null is no filter, 0 for important 1 for not important.
        /// </summary>
        [DataMember(Name = "priority")]
        public BaseValueRangeCriteria<int> Priority
        {
            get
            {
                return m_priority;
            }
            set
            {
                // Null means no priority filter; a new range object always counts as a change even
                // with equal bounds.
                if (m_priority != value)
                {
                    m_priority = value;
                    NotifyPropertyChanged("Priority");
                }
            }
        }

        /// <summary>
        /// Gets or sets the flag for showing the task count.
        /// </summary>
        [DataMember]
        public bool ShowTaskCount { get; set; } = true;

        #endregion
    }
}
