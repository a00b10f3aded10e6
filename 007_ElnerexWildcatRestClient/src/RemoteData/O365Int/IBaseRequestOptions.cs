/*
 * Request options with a settable maximum item count.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseRequestOptions
    {
        int MaxItemCount { get; set; }
    }
}
