/*
 * Request options that also carry a collection of preview items.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseQueryRequestOptions : IBaseRequestOptions
    {
        IObservableCollectionBase PreviewItems { get; }
    }
}
