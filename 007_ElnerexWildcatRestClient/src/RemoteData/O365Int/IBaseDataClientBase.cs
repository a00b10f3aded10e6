/*
 * Base client contract: a settable name and a read-only credential type.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseDataClientBase : IRemoteDataClient
    {
        string Name { get; set; }
        EmjCredentialType CredentialType { get; }
    }
}
