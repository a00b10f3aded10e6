/*
 * Common holder for a remote object's identifier and display name.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteBase
    {
        public RemoteBase(string id)
        {
            Id = id;
        }
        public string Id { get; set; }
        public string Name { get; set; }
    }
}
