/*
 * Lock state of a remote file and who holds it.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteLock
    {
        public bool IsLocked { get; set; }
        public bool IsLockedByCurrentUser { get; set; }
        public RemoteUser Owner { get; set; }
    }
}
