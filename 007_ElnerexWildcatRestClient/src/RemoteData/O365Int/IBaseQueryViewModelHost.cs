/*
 * Internal host that a query view model uses: a quick filter text for field mappings, lookups for
 * field names and topic field names, and factories for field mappings and their view models. It
 * raises property change notifications.
 */
using Elnerex.RemoteData;
using System.ComponentModel;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal interface IBaseQueryViewModelHost<TClient, TQuery> : INotifyPropertyChanged
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        string FieldMappingsQuickFilterText { get; }
        string GetFieldName(string fieldId);
        string GetTopicFieldName(TopicField topicField);
        BaseFieldMapping BuidFieldMapping(string fieldId, TopicField topicField);
        /// <summary>
        /// Both view model factories take a host interface for the new view model as well as the
        /// field or topic field it wraps.
        /// </summary>
        BaseFieldMappingViewModel<TClient, TQuery> BuildFieldMappingViewModel(
            IBaseFieldMappingViewModelHost<TClient, TQuery> host, 
            string fieldId);

        BaseTopicFieldViewModel<TClient, TQuery> BuidTopicFieldViewModel(
            IBaseTopicFieldViewModelHost<TClient, TQuery> host, 
            TopicField topicField);
    }
}
