/*
 * Internal host that a topic field view model uses to look up a topic field's name.
 */
using Elnerex.RemoteData;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal interface IBaseTopicFieldViewModelHost<TClient, TQuery>
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        string GetTopicFieldName(TopicField topicField);
    }
}
