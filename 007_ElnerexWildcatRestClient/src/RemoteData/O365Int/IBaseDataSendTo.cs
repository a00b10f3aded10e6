namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// A client that also sends topics to the remote source as new items.
    /// </summary>
    public interface IBaseDataSendTo<TQuery> : IBaseDataClient<TQuery>, IRemoteDataSendTo where TQuery : BaseItem, IBaseQuery
    {
    }

    /// <summary>
    /// The dialog of a send-to query.
    /// </summary>
    public interface IBaseSendToDialogService : IBaseDialogService
    {
    }
}
