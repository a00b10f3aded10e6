/*
 * Turns a download, upload or duplicate reply into a RemoteBriefItem whose URL is built from the
 * item id under the cloud scheme, keeping only the name.
 */
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud;

using Elnerex.IO.Utilities;

using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudItemDownloadExtensions
    {
        internal static RemoteBriefItem ToRemoteBriefItem(this CloudItemDownload item)
        {
            return new RemoteBriefItem(RemoteFileUtils.CreateUrl(item.Id, SchemeName))
            {
                Name = item.Name
            };
        }
    }
}
