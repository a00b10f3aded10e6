/*
 * Actions the current user may take on a remote item.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemotePermissions
    {
        public bool CanOpen { get; set; }
        public bool CanEdit { get; set; }
        public bool CanDelete { get; set; }
        public bool CanRename { get; set; }
    }
}
