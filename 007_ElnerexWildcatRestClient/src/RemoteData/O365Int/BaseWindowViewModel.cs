/*
 * Adds no members to RemoteDataBaseWindowViewModel; BaseSendToViewModel derives from it.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class BaseWindowViewModel :
        Elnerex.Wildcat.RestClient.RemoteDataBaseWindowViewModel
    {
    }
}
