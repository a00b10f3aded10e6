/*
 * Generic data client typed by its query class, with a settable query list and the current remote
 * user.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseDataClient<TQuery> : IBaseDataClientBase, IRemoteDataClient where TQuery : BaseItem, IBaseQuery
    {
        IEnumerable<TQuery> Queries { get; set; }
        Elnerex.Wildcat.RestClient.RemoteFiles.RemoteUser CurrentUser { get; }
    }
}
