using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Data model object for working with a Planner Bucket.
    /// </summary>
    [DataContract]
    public class PlannerBucket : BaseItem
    {
		#region MEMBERS

        /// <summary>
        /// Used to store the name property.
        /// </summary>
        private string m_name;

        /// <summary>
        /// Used to store the plan ID property.
        /// </summary>
        private string m_planId;

        /// <summary>
        /// Used to store the order hint property.
        /// </summary>
        private string m_orderHint;

		#endregion
		
		#region PROPERTIES

        /// <summary>
        /// Gets or sets the name of the Planner bucket. Name of the bucket.
        /// </summary>
        [DataMember(Name = "name")]
        public string Name
        {
            get { return m_name; }
            set
            {
                // The event is raised only when the value really changes, so setting the same name
                // again, including null over null, stays silent.
                if (m_name != value)
                {
                    m_name = value;
                    NotifyPropertyChanged("Name");
                }
            }
        }

        /// <summary>
        /// Gets or sets the plan ID of the Planner bucket. Plan ID to which the bucket belongs.
        /// </summary>
        [DataMember(Name = "planId")]
        public string PlanId
        {
            get { return m_planId; }
            set
            {
                // An ordinal string comparison; a change of case alone counts as a change and
                // raises the event.
                if (m_planId != value)
                {
                    m_planId = value;
                    NotifyPropertyChanged("PlanId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the hint used to order items of this type in a list view.
        /// </summary>
        [DataMember(Name = "orderHint")]
        public string OrderHint
        {
            get { return m_orderHint; }
            set
            {
                // The hint is kept as an opaque string from the service and is never parsed or
                // compared for order here.
                if (m_orderHint != value)
                {
                    m_orderHint = value;
                    NotifyPropertyChanged("OrderHint");
                }
            }
        }

        #endregion
    }
}
