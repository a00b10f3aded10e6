/*
 * SharePoint kinds of remote folder and file; the file adds whether an explicit check-out is
 * required.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class SharePointRemoteFolder : RemoteFolder
    {
        public SharePointRemoteFolder(string id) : base(id)
        { }
    }

    public class SharePointRemoteFile : RemoteFile
    {
        public SharePointRemoteFile(string id) : base(id) { }
        public bool RequireExplicitCheckout { get; set; }
    }
}
