/*
 * Check-out state of a remote file and who holds it.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteCheckOut
    {
        public bool IsCheckedOut { get; set; }
        public bool IsCheckedOutByCurrentUser { get; set; }
        public RemoteUser Owner { get; set; }
    }
}
