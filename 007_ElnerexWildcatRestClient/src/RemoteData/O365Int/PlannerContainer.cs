using Elnerex.IO.Utilities;
using Newtonsoft.Json;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// The containing entity of a planner. It can be a Group or a User.
    /// </summary>
    [DataContract]
    public class PlannerContainer : BaseItem
    {
        #region MEMBERS

        /// <summary>
        /// Used to store type property.
        /// </summary>
        private EmjContainerType? m_type;

        /// <summary>
        /// Used to store container ID property.
        /// </summary>
        private string m_containerId;

        /// <summary>
        /// Used to store URL property.
        /// </summary>
        private string m_url;
        #endregion

        #region PROPERTIES

        /// <summary>
        /// Gets or sets the type of the Planner container. Type of the container. Possible values are: unknownFutureValue, group, user.
        /// </summary>
        [DataMember(Name = "type")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjContainerType>))]
        public EmjContainerType? Type
        {
            // Unknown type strings from the service go through the converter with a default, so
            // deserialising does not fail on a new value.
            get { return m_type; }
            set
            {
                // Nullable comparison: null to a value, a value to null and a value to another
                // value each raise the event once.
                if (m_type != value)
                {
                    m_type = value;
                    NotifyPropertyChanged("Type");
                }
            }
        }

        /// <summary>
        /// Gets or sets the container ID of the Planner container. Id of the group in which the containing entity (plan or folder) is located.
        /// </summary>
        [DataMember(Name = "containerId")]
        public string ContainerId
        {
            get { return m_containerId; }
            set
            {
                // Plain string comparison; the id is stored as given, with no trimming or case
                // folding.
                if (m_containerId != value)
                {
                    m_containerId = value;
                    NotifyPropertyChanged("ContainerId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the URL of the Planner container. URL of the container.
        /// </summary>
        [DataMember(Name = "url")]
        public string Url
        {
            get { return m_url; }
            set
            {
                // The URL is kept exactly as received and is not checked for form.
                if (m_url != value)
                {
                    m_url = value;
                    NotifyPropertyChanged("Url");
                }
            }
        }
        #endregion
    }
}
