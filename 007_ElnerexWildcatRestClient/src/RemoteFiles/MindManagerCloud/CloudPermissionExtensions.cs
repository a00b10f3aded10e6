/*
 * Maps cloud read and write permissions onto RemotePermissions as open and edit rights; delete and
 * rename are always reported as not allowed.
 */
using Elnerex.Wildcat.RestClient.RemoteFiles;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudPermissionExtensions
    {
        internal static RemotePermissions ToRemotePermissions(this CloudPermission permission)
        {
            return new RemotePermissions
            {
                CanOpen = permission.CanRead,
                CanEdit = permission.CanWrite,
                CanDelete = false,
                CanRename = false
            };
        }
    }
}
