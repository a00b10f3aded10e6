/*
 * Internal token source for a user. The cancellation token comes first, and
 * refreshTokenIfExpiredIn defaults to 5.
 */
using System.Threading.Tasks;
using System.Threading;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal interface IGraphClientTokenProvider
    {
        Task<string> GetTokenForUserAsync(
            CancellationToken cancellationToken,
            int refreshTokenIfExpiredIn = 5);
    }
}
