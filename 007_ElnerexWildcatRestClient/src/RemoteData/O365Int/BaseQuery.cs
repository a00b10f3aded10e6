/*
 * Serializable query definition carrying a name, a query type, field mappings and an options
 * object of the generic TOptions type. Each instance gets a fresh GUID id when it is built. The
 * explicit IBaseQuery members hand out the same Options and Mappings objects through interface
 * types and stay out of serialization.
 */
using System;
using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Newtonsoft.Json;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.RemoteData;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseQuery<TOptions> : BaseItem, IBaseQuery where TOptions : class, IBaseQueryRequestOptions, new()
    {
        private string m_name;

        private EmjBaseQueryType m_queryType;

        private ObservableCollectionImpl<BaseFieldMapping> m_mappings = new();

        /// <summary>
        /// The new() constraint lets each query start with its own options object instead of null.
        /// </summary>
        private TOptions m_options = new TOptions();

        public BaseQuery()
        {
            RenewId();
        }

        [DataMember(Name = "queryType")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjBaseQueryType>))]
        public EmjBaseQueryType QueryType
        {
            get { return m_queryType; }
            set
            {
                if (m_queryType != value)
                {
                    m_queryType = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "name")]
        public string Name
        {
            get { return m_name; }
            set
            {
                if (m_name != value)
                {
                    m_name = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "mappings")]
        public ObservableCollectionImpl<BaseFieldMapping> Mappings
        {
            get { return m_mappings; }
            set
            {
                // Order is ignored and no comparer is passed, so assigning the same mappings in
                // another order keeps the existing collection instance.
                if (!EnumerableEqualityUtilities.Equals<BaseFieldMapping>(m_mappings, value, comparer: null, orderMatter: false))
                {
                    m_mappings = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "options")]
        public TOptions Options
        {
            get { return m_options; }
            set
            {
                // TOptions is constrained to class, so != here compares references; a different
                // object holding equal settings still counts as a change.
                if (m_options != value)
                {
                    m_options = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public void RenewId()
        {
            // Each call overwrites Id with a new random GUID string, and the earlier id is not
            // kept.
            this.Id = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// These explicit members return the same objects as the public properties;
        /// IgnoreDataMember keeps them from being written a second time.
        /// </summary>
        [IgnoreDataMember]
        IBaseQueryRequestOptions IBaseQuery.Options => Options;

        [IgnoreDataMember]
        IObservableCollection<BaseFieldMapping> IBaseQuery.Mappings => Mappings;
    }
}
