/*
 * Send-to operations: build a query object from the main selection topic, and refresh a given
 * query for a topic asynchronously with cancellation.
 */
using System.Threading;
using System.Threading.Tasks;
using Elnerex.AddInLibrary;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IRemoteDataSendTo
    {
        JObject AddSendToQuery(ITopicReader mainSelectionTopic);
        Task<JToken> RefreshSendToQueryAsync(ITopicReader topic, JObject queryObject, CancellationToken cancellationToken);
    }
}
