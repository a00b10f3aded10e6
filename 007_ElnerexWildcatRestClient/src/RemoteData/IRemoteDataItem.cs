/*
 * Smallest remote data item contract: a string identifier.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IRemoteDataItem
    {
        string Id { get; }
    }
}
