/*
 * Observable, serializable pairing of a field id with the set of TopicField variants that belong
 * to it. Both setters raise notifications only on a real change.
 */
using Elnerex.UI.WPF.ViewModels;
using Elnerex.RemoteData;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Each varint of a map profile.
    /// </summary>
    [DataContract]
    public class BaseFieldMappingVariant : ObservableModel
    {
        /// <summary>
        /// Starts as an empty string, so an unset id reads as empty rather than null.
        /// </summary>
        private string m_fieldId = String.Empty;

        /// <summary>
        /// Field Id. Unique id of field.
        /// </summary>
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

        /// <summary>
        /// Starts as an empty sequence, so readers get no null before anything is assigned.
        /// </summary>
        private IEnumerable<TopicField> m_topicFieldVariants = Enumerable.Empty<TopicField>();
        [DataMember(Name = "topicFieldVariants")]
        public IEnumerable<TopicField> TopicFieldVariants
        {
            get { return m_topicFieldVariants; }
            set
            {
                // Compared without regard to order and with no comparer passed. Assigning the same
                // items in another order counts as no change, so the old sequence, with its old
                // order, is kept.
                if (!EnumerableEqualityUtilities.Equals<TopicField>(m_topicFieldVariants, value, comparer: null, orderMatter: false))
                {
                    m_topicFieldVariants = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }
}
