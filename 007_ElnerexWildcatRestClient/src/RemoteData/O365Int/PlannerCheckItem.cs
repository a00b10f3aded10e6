using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Data model object for working with a Planner Check Item.
    /// </summary>
    [DataContract]
    public class PlannerCheckItem : BaseItem
    {
        #region MEMBERS

        /// <summary>
        /// Used to store the name property.
        /// </summary>
        private string m_title;

        /// <summary>
        /// Used to store order hint property.
        /// </summary>
        private string m_orderHint;

        /// <summary>
        /// Used to store is checked property.
        /// </summary>
        private bool? m_isChecked;

        /// <summary>
        /// Used to store last modified date time property.
        /// </summary>
        private DateTimeOffset? m_lastModifiedDateTime;

        #endregion

        #region PROPERTIES

        /// <summary>
        /// Gets or sets the title of the Planner check item. Name of the checklist item.
        /// </summary>
        [DataMember(Name = "title")]
        public string Title
        {
            get { return m_title; }
            set
            {
                // Setters raise the event only on a real change, so repeated loads of the same
                // item stay silent.
                if (m_title != value)
                {
                    m_title = value;
                    NotifyPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// Gets or sets the order hint of the Planner check item. Hint used to order items of this type in a list view. More information about using order hints in Planner can be found in Ordering and assignments in Microsoft Planner.
        /// </summary>
        [DataMember(Name = "orderHint")]
        public string OrderHint
        {
            get { return m_orderHint; }
            set
            {
                // The hint is an opaque string from the service and is stored untouched.
                if (m_orderHint != value)
                {
                    m_orderHint = value;
                    NotifyPropertyChanged("OrderHint");
                }
            }
        }

        /// <summary>
        /// Gets or sets the is checked property of the Planner check item. Value indicating if the checklist item is marked as complete.
        /// </summary>
        [DataMember(Name = "isChecked")]
        public bool? IsChecked
        {
            get { return m_isChecked; }
            set
            {
                // Null means the service did not send the flag, which is different from false.
                if (m_isChecked != value)
                {
                    m_isChecked = value;
                    NotifyPropertyChanged("IsChecked");
                }
            }
        }

        /// <summary>
        /// Gets or sets the last modified date time of the Planner check item. Date and time when the item was last modified. The Timestamp type represents date and time information using ISO 8601 format and is always in UTC time. For example, midnight UTC on Jan 1, 2014 is 2014-01-01T00:00:00Z.
        /// </summary>
        [DataMember(Name = "lastModifiedDateTime")]
        public DateTimeOffset? LastModifiedDateTime
        {
            get { return m_lastModifiedDateTime; }
            set
            {
                // Stored as received; no conversion to UTC is made here.
                if (m_lastModifiedDateTime != value)
                {
                    m_lastModifiedDateTime = value;
                    NotifyPropertyChanged("LastModifiedDateTime");
                }
            }
        }

        #endregion
    }
}
