/*
 * Remote data client that also exposes a resource and its queries.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IJiraRemoteDataClient : IRemoteDataClient
    {
        JiraResource Resource { get; }

        IEnumerable<JiraQuery> Queries { get; }
    }
}
