/*
 * Internal host that a field mapping view model uses: the query model, field variants, lookups for
 * field names and topic field names, and factories for field mappings and topic field view models.
 */
using Elnerex.RemoteData;
using System.Collections.Generic;
using System.ComponentModel;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Extends INotifyPropertyChanged, so a view model can subscribe to changes on the host.
    /// </summary>
    internal interface IBaseFieldMappingViewModelHost<TClient, TQuery> : INotifyPropertyChanged
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        TQuery Model { get; }
        IEnumerable<BaseFieldMappingVariant> FieldVariants { get; }

        string GetFieldName(string fieldId);
        string GetTopicFieldName(TopicField topicField);
        BaseFieldMapping BuidFieldMapping(string fieldId, TopicField topicField);
        BaseTopicFieldViewModel<TClient, TQuery> BuidTopicFieldViewModel(TopicField topicField);
    }
}
