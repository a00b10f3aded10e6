/*
 * A remote item that is a file, with optional lock and check-out details.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteFile : RemoteItem
    {
        public RemoteFile(string id) : base(id)
        {
            Type = EmjType.File;
        }

        public RemoteLock Lock { get; set; }
        public RemoteCheckOut CheckedOut { get; set; }
    }
}
