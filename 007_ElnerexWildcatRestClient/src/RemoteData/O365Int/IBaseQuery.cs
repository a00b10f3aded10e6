/*
 * Query contract that redeclares Name with a setter through new, adds mappings and options, and
 * can renew its Id.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseQuery : IRemoteDataQuery
    {
        new string Name { get; set; }
        IObservableCollection<BaseFieldMapping> Mappings { get; }
        IBaseQueryRequestOptions Options { get; }
        void RenewId();
    }
}
