/*
 * A remote account: Id and Name from RemoteBase, plus its login.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteUser : RemoteBase
    {
        public RemoteUser(string id) : base(id) { }

        public string Login { get; set; }
    }
}
