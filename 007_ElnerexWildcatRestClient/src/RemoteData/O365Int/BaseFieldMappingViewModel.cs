/*
 * Keeps one field's mapping in step with the host's query model. The field counts as mapped when
 * Host.Model.Mappings holds an entry with the same FieldId, and setting IsMapped adds or removes
 * that entry. The selected topic field is held locally: it is copied from an existing mapping when
 * FieldId is assigned and written back into that mapping whenever it changes. Initialize must set
 * Host before FieldId and build the variants last, because both the mapping lookup and the variant
 * lookup read the host and filter by FieldId.
 */
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class BaseFieldMappingViewModel<TClient, TQuery> :
        Elnerex.UI.WPF.ViewModels.ObservableModel
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        private IBaseFieldMappingViewModelHost<TClient, TQuery> m_host;
        private string m_fieldId = string.Empty;
        private Elnerex.RemoteData.TopicField m_topicField = Elnerex.RemoteData.TopicField.ChildTopic;
        private System.Collections.Generic.IEnumerable<BaseTopicFieldViewModel<TClient, TQuery>> m_topicFieldVariants = System.Linq.Enumerable.Empty<BaseTopicFieldViewModel<TClient, TQuery>>();

        /// <summary>
        /// Host comes first so that SetFieldId can find an existing mapping and copy its topic
        /// field. FieldId comes next so that BuildTopicFieldVariants picks the variant entry for
        /// this field.
        /// </summary>
        internal virtual void Initialize(
            IBaseFieldMappingViewModelHost<TClient, TQuery> host,
            string fieldId)
        {
            Host = host;
            FieldId = fieldId;
            BuildTopicFieldVariants();
        }

        /// <summary>
        /// True when the host's query already holds a mapping for FieldId. A notification is raised
        /// only when SetMapped reports that the mapping set actually changed.
        /// </summary>
        public bool IsMapped
        {
            get => GetMapped();
            set
            {
                if (SetMapped(value))
                {
                    NotifyPropertyChanged();
                }
            }
        }

        public string FieldId
        {
            get => GetFieldId();
            private protected set
            {
                if (SetFieldId(value))
                {
                    NotifyPropertyChanged();
                }
            }
        }

        public string FieldName
        {
            get => GetFieldName();
        }

        public Elnerex.RemoteData.TopicField TopicField
        {
            get => GetTopicField();
            set
            {
                if (SetTopicField(value))
                {
                    NotifyPropertyChanged();
                }
            }
        }

        public string TopicFieldName
        {
            get => GetTopicFieldName();
        }

        public System.Collections.Generic.IEnumerable<BaseTopicFieldViewModel<TClient, TQuery>> TopicFieldVariants
        {
            get => m_topicFieldVariants;
            private protected set
            {
                if (false ==
                    EnumerableEqualityUtilities.Equals(m_topicFieldVariants, value))
                {
                    m_topicFieldVariants = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public BaseTopicFieldViewModel<TClient, TQuery> TopicFieldSingleVariant
        {
            get => TopicFieldVariants.FirstOrDefault();
        }

        /// <summary>
        /// True when there are at least two variants: Skip(1) drops the first, so one variant gives
        /// false and two give true.
        /// </summary>
        public bool IsMultiplyTopicFieldVariants
        {
            get => TopicFieldVariants.Skip(1).Any();
        }

        internal IBaseFieldMappingViewModelHost<TClient, TQuery> Host
        {
            get => m_host;
            // The old host is unsubscribed before the swap and the new one is subscribed after it,
            // so only the current host's PropertyChanged reaches OnHostPropertyChanged.
            private set
            {
                if (m_host != value)
                {
                    UnsubscribeHostEvents();
                    m_host = value;
                    SubscribeHostEvents();
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Chains notifications for values computed from others: FieldName depends on FieldId,
        /// TopicFieldName on TopicField, and the mapping and variant properties on Host. The case
        /// labels are literal property names, so renaming those properties means updating them
        /// here.
        /// </summary>
        public override void NotifyPropertyChanged
        (
            [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null
        )
        {
            base.NotifyPropertyChanged(propertyName);

            switch (propertyName)
            {
                case "FieldId":
                    NotifyPropertyChanged(nameof(FieldName));
                    return;
                case "TopicField":
                    NotifyPropertyChanged(nameof(TopicFieldName));
                    return;
                case "Host":
                    NotifyPropertyChanged
                    (
                        nameof(IsMapped),
                        nameof(TopicFieldVariants),
                        nameof(TopicFieldSingleVariant),
                        nameof(IsMultiplyTopicFieldVariants)
                    );
                    return;
            }
        }

        private protected virtual void UnsubscribeHostEvents()
        {
            if (null != Host)
            {
                Host.PropertyChanged -= OnHostPropertyChanged;
            }
        }

        private protected virtual void SubscribeHostEvents()
        {
            if (null != Host)
            {
                Host.PropertyChanged += OnHostPropertyChanged;
            }
        }

        /// <summary>
        /// Finds the host's variant entry whose FieldId equals this field's and returns its topic
        /// field list. Any missing link (no host, no variants, no match or a null list) yields an
        /// empty sequence.
        /// </summary>
        private protected virtual System.Collections.Generic.IEnumerable<Elnerex.RemoteData.TopicField> GetTopicFieldModels()
        {
            return
                (
                    Host?.
                    FieldVariants?.
                    FirstOrDefault(fv => fv.FieldId == FieldId)
                )?.
                TopicFieldVariants ?? System.Linq.Enumerable.Empty<Elnerex.RemoteData.TopicField>();
        }

        /// <summary>
        /// Each topic field goes through the host's factory and the result is materialized once, so
        /// repeated reads of TopicFieldVariants return the same view model instances.
        /// </summary>
        private protected virtual void BuildTopicFieldVariants()
        {
            var variantModels = GetTopicFieldModels();
            if (null != variantModels)
            {
                TopicFieldVariants =
                    variantModels.
                        Select(t => Host.BuidTopicFieldViewModel(t)).
                        ToList();
            }
            else
            {
                TopicFieldVariants = System.Linq.Enumerable.Empty<BaseTopicFieldViewModel<TClient, TQuery>>();
            }
        }

        /// <summary>
        /// Returns null when there is no host or no model. Otherwise it returns the first mapping
        /// with a matching FieldId, so a later duplicate entry for the same field is never seen.
        /// </summary>
        private protected virtual BaseFieldMapping GetFieldMapping()
        {
            var query = Host?.Model;
            if (null == query)
            {
                return null;
            }

            return
                query.Mappings.
                FirstOrDefault(fv => fv.FieldId == FieldId);
        }

        private protected virtual string GetFieldName()
        {
            return Host?.GetFieldName(FieldId) ?? string.Empty;
        }

        private protected virtual string GetTopicFieldName()
        {
            return
                Host?.GetTopicFieldName(TopicField) ??
                    string.Empty;
        }

        private protected virtual bool GetMapped()
        {
            return null != GetFieldMapping();
        }

        /// <summary>
        /// Acts only when the requested state differs from the current one. For example, IsMapped =
        /// true with no existing mapping builds one from FieldId and the current TopicField and
        /// adds it, while IsMapped = false removes the exact instance found. Adding requires Host
        /// and Host.Model to be set. Returns whether anything changed.
        /// </summary>
        private protected virtual bool SetMapped(bool mapped)
        {
            var fieldMapping = GetFieldMapping();
            var result = (mapped != (null != fieldMapping));

            if (result)
            {
                if (mapped)
                {
                    // Create mapping
                    var fieldMappingToAdd = Host.BuidFieldMapping(FieldId, TopicField);
                    Host.Model.Mappings.Add(fieldMappingToAdd);
                }
                else
                {
                    // Remove mapping
                    Host.Model.Mappings.Remove(fieldMapping);
                }
            }

            return result;
        }

        private protected virtual string GetFieldId()
        {
            return m_fieldId;
        }

        /// <summary>
        /// After the new id is stored, an existing mapping for it supplies the topic field through
        /// the TopicField setter, which also raises that notification. For an unmapped field the
        /// current TopicField is kept.
        /// </summary>
        private protected virtual bool SetFieldId(string fieldId)
        {
            var result = (m_fieldId != fieldId);

            if (result)
            {
                m_fieldId = fieldId;

                var mapping = GetFieldMapping();
                if (null != mapping)
                {
                    TopicField = mapping.TopicField;
                }
            }

            return result;
        }

        private protected virtual Elnerex.RemoteData.TopicField GetTopicField()
        {
            return m_topicField;
        }

        /// <summary>
        /// When the value changes and a mapping exists for FieldId, the mapping's TopicField is
        /// overwritten too. Without a mapping only the local value changes, and SetMapped uses it
        /// later if the field becomes mapped.
        /// </summary>
        private protected virtual bool SetTopicField(Elnerex.RemoteData.TopicField topicField)
        {
            var result = (m_topicField != topicField);

            if (result)
            {
                m_topicField = topicField;

                // Update new topic field in mapping, if the last not null
                var mapping = GetFieldMapping();
                if (null != mapping)
                {
                    mapping.TopicField = topicField;
                }
            }

            return result;
        }

        /// <summary>
        /// Only a change of the host's FieldVariants is handled, and it re-raises just the two
        /// derived variant properties.
        /// </summary>
        private void OnHostPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if ("FieldVariants" == e.PropertyName)
            {
                NotifyPropertyChanged
                (
                    nameof(IsMultiplyTopicFieldVariants),
                    nameof(TopicFieldSingleVariant)
                );
            }
        }
    }
}
