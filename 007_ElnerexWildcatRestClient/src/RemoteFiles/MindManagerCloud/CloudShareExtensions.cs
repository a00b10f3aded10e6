/*
 * Decides whether a share record is shared: by email when any entry has a non-empty address, by
 * link when the link permission grants read or write.
 */
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudShareExtensions
    {
        internal static bool IsShared(this CloudShare share)
        {
            return share.IsSharedByEmails() || share.IsSharedByLink();
        }

        internal static bool IsSharedByEmails(this CloudShare share)
        {
            var emails = share.Emails;

            return (emails is not null) && emails.Any(e => !string.IsNullOrEmpty(e.Email));
        }

        internal static bool IsSharedByLink(this CloudShare share)
        {
            // A missing link or permission counts as not shared.
            return share.Link?.Permission?.CanWrite == true || share.Link?.Permission?.CanRead == true;
        }
    }
}
