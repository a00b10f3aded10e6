using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// An observable remote item with its id, the base of the To Do and Planner items and queries.
    /// </summary>
    [DataContract]
    public class RemoteDataItem : ObservableModel, IRemoteDataItem
    {
        private string m_id;

        [DataMember(Name = "id")]
        public string Id
        {
            get { return m_id; }
            set
            {
                if (m_id != value)
                {
                    m_id = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }

    /// <summary>
    /// One query mapping: the remote field and the topic field it goes to (stored by member name).
    /// </summary>
    [DataContract]
    public class RemoteDataFieldMapping : ObservableModel
    {
        private string m_fieldId;
        private Elnerex.RemoteData.TopicField m_topicField;

        [DataMember(Name = "fieldId")]
        public string FieldId
        {
            get { return m_fieldId; }
            set
            {
                if (m_fieldId != value)
                {
                    m_fieldId = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "topicField")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<Elnerex.RemoteData.TopicField>))]
        public Elnerex.RemoteData.TopicField TopicField
        {
            get { return m_topicField; }
            set
            {
                if (m_topicField != value)
                {
                    m_topicField = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }
}
