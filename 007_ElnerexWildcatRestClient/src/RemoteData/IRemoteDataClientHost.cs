/*
 * Application host that also lists its remote data clients.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IRemoteDataClientHost : IApplicationHost
    {
        IEnumerable<IRemoteDataClient> Clients { get; }
    }
}
