/*
 * Remote file place that adds token and redirect URIs, duplicates files and looks up share info by
 * item id or URL with a request host, refreshes the access token with a bool result, and shows a
 * share introduction.
 */
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud;
using System.Threading.Tasks;
using System.Threading;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public interface IMindManagerCloudRemoteFilePlace : IRemoteFilePlaceEx
    {
        string TokenUri { get; }
        string RedirectUri { get; }

        Task<RemoteFile> DuplicateFileAsync(string itemIdOrUrl, IRemoteRequestHost requestHost);
        Task<CloudShare> GetFileShareInfoAsync(string itemIdOrUrl, IRemoteRequestHost requestHost);
        Task<bool> RefreshAccessTokenAsync(CancellationToken cancellationToken = default);
        ShareIntroductionResult ShowShareIntroduction();
    }
}
