/*
 * One stored field-to-topic mapping of a query, serialized under data-contract names. Each setter
 * raises a change notification only when the value really changes.
 */
using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.ViewModels;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// One mapping of a query: the Jira field and the part of the topic it fills.
    /// </summary>
    [DataContract]
    public class JiraQueryFieldMapping : ObservableModel
    {
        private string m_fieldId = string.Empty;
        /// <summary>
        /// A new mapping targets a plain property until TopicField is set.
        /// </summary>
        private TopicField m_topicField = TopicField.Property;

        [DataMember(Name = RemoteDataConstants.FieldId)]
        public string FieldId
        {
            get { return m_fieldId; }
            set
            {
                if (m_fieldId != value)
                {
                    m_fieldId = value;
                    NotifyPropertyChanged(nameof(FieldId));
                }
            }
        }

        /// <summary>
        /// The topic field is written under this name as an enum through
        /// StringEnumConverterWithDefault.
        /// </summary>
        [DataMember(Name = RemoteDataConstants.TopicField)]
        [JsonConverter(typeof(StringEnumConverterWithDefault<TopicField>))]
        public TopicField TopicField
        {
            get { return m_topicField; }
            set
            {
                if (m_topicField != value)
                {
                    m_topicField = value;
                    NotifyPropertyChanged(nameof(TopicField));
                }
            }
        }
    }
}
