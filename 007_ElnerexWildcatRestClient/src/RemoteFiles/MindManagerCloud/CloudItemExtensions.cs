/*
 * Converts a listed cloud item into the program's file or folder model. The item's type decides
 * which class is built. Both get a URL made from the id under the cloud scheme, local-time
 * timestamps and a path collection split from the item path. The owner is attached last when the
 * item has one.
 */
using System.Collections.Generic;
using System.Linq;

using Elnerex.IO.Utilities;

using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudItemExtensions
    {
        internal static IEnumerable<RemoteBase> GetPathCollection(this CloudItem item)
        {
            // RemoveEmptyEntries drops the empty pieces left by leading, trailing and doubled
            // slashes, so "/folder/sub/" yields two parts, folder and sub, and the root "/" yields
            // none.
            var parts = item.Path.Split(new[] { UrlPathDelimeter }, System.StringSplitOptions.RemoveEmptyEntries);
            // Each segment becomes a RemoteBase with an empty id and only a name; ToList
            // materializes the list so the objects are not created again on each enumeration.
            return parts.Select(name => new RemoteBase(string.Empty) { Name = name }).ToList();
        }

        internal static RemoteItem ToRemoteItem(this CloudItem item)
        {
            RemoteItem? result = null;

            // A type other than file or folder leaves result null, and null is what the caller
            // gets back.
            if (item.IsFile)
            {
                result = new MindManagerCloudFile(RemoteFileUtils.CreateUrl(item.Id, SchemeName))
                {
                    Name = item.Name,
                    Size = item.Size,
                    CreatedAt = item.CreatedAt?.ToLocalTime(),
                    ModifiedAt = item.UpdatedAt?.ToLocalTime(),
                    PathCollection = GetPathCollection(item),
                    SharedByEmail = item.SharedByEmail,
                    SharedByLink = item.SharedByLink,
                    CTag = item.Hash ?? string.Empty
                };
            }
            else if (item.IsFolder)
            {
                result = new MindManagerCloudFolder(RemoteFileUtils.CreateUrl(item.Id, SchemeName))
                {
                    Name = item.Name,
                    Size = 0L,
                    CreatedAt = item.CreatedAt?.ToLocalTime(),
                    ModifiedAt = item.UpdatedAt?.ToLocalTime(),
                    PathCollection = GetPathCollection(item),
                };
            }

            if (result != null && item.Owner != null)
            {
                result.Owner = item.Owner.ToRemoteUser();
            }

            return result;
        }
    }
}
