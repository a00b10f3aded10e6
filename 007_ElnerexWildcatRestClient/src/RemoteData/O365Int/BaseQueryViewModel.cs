/*
 * Holds one query being edited together with the list of per-field mapping view models built for
 * it. Assigning FieldVariants rebuilds that list: each item is created through the host and gets
 * this instance as its own host, so name lookups and factory calls flow up through these explicit
 * interface members to the outer host. The class watches the host's filter text to refresh
 * FilteredFieldMappings. It also watches the model's Mappings collection to refresh
 * HasMappedFields, which changes whenever a field mapping view model adds or removes an entry.
 * BuildFieldVariants and ResetFieldMappings are empty hooks here.
 */
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class BaseQueryViewModel<TClient, TQuery> :
        Elnerex.UI.WPF.ViewModels.ObservableModel,
        IBaseFieldMappingViewModelHost<TClient, TQuery>,
        IBaseTopicFieldViewModelHost<TClient, TQuery>
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        private IBaseQueryViewModelHost<TClient, TQuery> m_host;
        private TQuery m_queryModel;
        private bool m_isNew;
        private System.Collections.Generic.IEnumerable<BaseFieldMappingViewModel<TClient, TQuery>> m_fieldMappingViewModels = System.Linq.Enumerable.Empty<BaseFieldMappingViewModel<TClient, TQuery>>();
        private System.Collections.Generic.IEnumerable<BaseFieldMappingVariant> m_fieldVariants = System.Linq.Enumerable.Empty<BaseFieldMappingVariant>();

        /// <summary>
        /// Host, Model and IsNew are set before BuildFieldVariants, because building mapping view
        /// models calls back through Host, reads Model's mappings and checks IsNew.
        /// </summary>
        internal virtual void Initialize(
            IBaseQueryViewModelHost<TClient, TQuery> host,
            TQuery query,
            bool isNew)
        {
            Host = host;
            Model = query;
            IsNew = isNew;
            BuildFieldVariants();
        }

        public TQuery Model
        {
            get => m_queryModel;
            private protected set
            {
                // The Mappings subscription moves from the old model to the new one. Without this,
                // HasMappedFields would stop updating or would keep reacting to the replaced
                // model.
                if (m_queryModel != value)
                {
                    UnsubscribeModelEvents();
                    m_queryModel = value;
                    SubscribeModelEvents();
                    NotifyPropertyChanged();
                }
            }
        }

        public bool IsNew
        {
            get => m_isNew;
            internal set
            {
                if (m_isNew != value)
                {
                    m_isNew = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public System.Collections.Generic.IEnumerable<BaseFieldMappingViewModel<TClient, TQuery>> FieldMappings
        {
            get => m_fieldMappingViewModels;
            private protected set
            {
                if (false ==
                    EnumerableEqualityUtilities.Equals(m_fieldMappingViewModels, value))
                {
                    m_fieldMappingViewModels = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public System.Collections.Generic.IEnumerable<BaseFieldMappingViewModel<TClient, TQuery>> FilteredFieldMappings
        {
            get => GetFilteredFieldMappings();
        }

        public bool HasFieldMappings
        {
            get => FieldMappings.Any();
        }

        /// <summary>
        /// Reads the model's mappings directly and is false when no model is set.
        /// </summary>
        public bool HasMappedFields
        {
            get => null != Model && Model.Mappings.Any();
        }

        internal IBaseQueryViewModelHost<TClient, TQuery> Host
        {
            get => m_host;
            private protected set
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

        internal System.Collections.Generic.IEnumerable<BaseFieldMappingVariant> FieldVariants
        {
            get => m_fieldVariants;
            private protected set
            {
                // Compares by reference, unlike FieldMappings, so assigning a new sequence always
                // rebuilds the mapping view models even when its contents are equal.
                if (m_fieldVariants != value)
                {
                    m_fieldVariants = value;
                    NotifyPropertyChanged();

                    BuildFieldMappings();
                }
            }
        }

        System.Collections.Generic.IEnumerable<BaseFieldMappingVariant> IBaseFieldMappingViewModelHost<TClient, TQuery>.FieldVariants
        {
            get => FieldVariants;
        }
        public override void NotifyPropertyChanged
        (
            [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null
        )
        {
            base.NotifyPropertyChanged(propertyName);

            switch (propertyName)
            {
                case nameof(FieldMappings):
                    NotifyPropertyChanged
                    (
                        nameof(HasFieldMappings),
                        nameof(FilteredFieldMappings)
                    );
                    return;
            }
        }

        internal virtual void BuildFieldVariants()
        {
        }

        /// <summary>
        /// Creates one mapping view model per field variant; each picks up its topic field from an
        /// existing mapping. An unmapped field starts on its first topic field variant, or
        /// ChildTopic when it has none, so a field whose variants are X and Y starts on X. Setting
        /// TopicField on an unmapped item does not touch Model. The list is published before
        /// ResetFieldMappings runs for a new query, so that hook sees the built mappings.
        /// </summary>
        internal virtual void BuildFieldMappings()
        {
            var mapList =
                FieldVariants.
                    Select(fv => Host.BuildFieldMappingViewModel(this, fv.FieldId)).
                    ToList();
            foreach (var map in mapList)
            {
                if (false == map.IsMapped)
                {
                    map.TopicField =
                        map.TopicFieldSingleVariant?.TopicField ??
                        Elnerex.RemoteData.TopicField.ChildTopic;
                }
            }

            FieldMappings = mapList;

            if (IsNew)
            {
                ResetFieldMappings();
            }
        }

        internal virtual void ResetFieldMappings()
        {
        }

        #region IBaseFieldMappingViewModelHost<TClient, TQuery>
        /// <summary>
        /// Exposes this query to its field mapping view models and forwards every lookup and
        /// factory call to the outer host. BuidTopicFieldViewModel passes this instance, so topic
        /// field view models resolve their names through it.
        /// </summary>
        TQuery IBaseFieldMappingViewModelHost<TClient, TQuery>.Model
        {
            get => Model;
        }

        string IBaseFieldMappingViewModelHost<TClient, TQuery>.GetFieldName(string fieldId)
        {
            return Host.GetFieldName(fieldId);
        }

        string IBaseFieldMappingViewModelHost<TClient, TQuery>.GetTopicFieldName(Elnerex.RemoteData.TopicField topicField)
        {
            return Host.GetTopicFieldName(topicField);
        }

        BaseFieldMapping IBaseFieldMappingViewModelHost<TClient, TQuery>.BuidFieldMapping(
            string fieldId, Elnerex.RemoteData.TopicField topicField)
        {
            return Host.BuidFieldMapping(fieldId, topicField);
        }

        BaseTopicFieldViewModel<TClient, TQuery> IBaseFieldMappingViewModelHost<TClient, TQuery>.BuidTopicFieldViewModel(
            Elnerex.RemoteData.TopicField topicField)
        {
            return Host.BuidTopicFieldViewModel(this, topicField);
        }
        #endregion IBaseFieldMappingViewModelHost<TClient, TQuery>

        #region IBaseTopicFieldViewModelHost<TClient, TQuery>
        string IBaseTopicFieldViewModelHost<TClient, TQuery>.GetTopicFieldName(Elnerex.RemoteData.TopicField topicField)
        {
            return Host.GetTopicFieldName(topicField);
        }
        #endregion IBaseTopicFieldViewModelHost<TClient, TQuery>

        private protected virtual void SubscribeHostEvents()
        {
            if (null == Host)
            {
                return;
            }

            Host.PropertyChanged += OnHostPropertyChanged;
        }

        private protected virtual void UnsubscribeHostEvents()
        {
            if (null == Host)
            {
                return;
            }

            Host.PropertyChanged -= OnHostPropertyChanged;
        }

        /// <summary>
        /// With no model or no Mappings collection nothing is subscribed, and HasMappedFields then
        /// updates only when Model changes.
        /// </summary>
        private protected virtual void SubscribeModelEvents()
        {
            if (null == Model?.Mappings)
            {
                return;
            }

            Model.Mappings.CollectionChanged += OnModelMappingsCollectionChanged;
        }

        private protected virtual void UnsubscribeModelEvents()
        {
            if (null == Model?.Mappings)
            {
                return;
            }

            Model.Mappings.CollectionChanged -= OnModelMappingsCollectionChanged;
        }

        /// <summary>
        /// Trims the host's filter text and keeps the mappings whose FieldName contains it,
        /// ignoring case under the current culture. An empty filter keeps every mapping because
        /// IndexOf of an empty string returns 0. For example, " ti " becomes "ti" and keeps
        /// "Title". Requires Host and a non-null filter text.
        /// </summary>
        private protected virtual System.Collections.Generic.IEnumerable<BaseFieldMappingViewModel<TClient, TQuery>> GetFilteredFieldMappings()
        {
            var criteria = Host.FieldMappingsQuickFilterText.Trim();

            return
                FieldMappings.
                    Where(f => -1 != f.FieldName.IndexOf(criteria, System.StringComparison.CurrentCultureIgnoreCase)).
                    ToList();
        }
        
        private void OnHostPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if ("FieldMappingsQuickFilterText" == e.PropertyName)
            {
                NotifyPropertyChanged(nameof(FilteredFieldMappings));
            }
        }

        private void OnModelMappingsCollectionChanged(
            object sender,
            System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            NotifyPropertyChanged(nameof(HasMappedFields));
        }
    }
}
