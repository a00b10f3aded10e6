/*
 * Remote data query: an identified item that also has a name.
 */
using Elnerex.AddInLibrary;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IRemoteDataQuery : IRemoteDataItem
    {
        string Name { get; }
    }
}
