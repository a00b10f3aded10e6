/*
 * Common base for the Jira dialog view models; it adds no members.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraBaseWindowViewModel : RemoteDataBaseWindowViewModel
    {
    }
}
