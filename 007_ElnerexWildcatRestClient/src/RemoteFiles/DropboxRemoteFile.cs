/*
 * Extends the shared remote folder and file types with Dropbox flags, passing each id unchanged to
 * the base constructor.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class DropboxRemoteFolder : RemoteFolder
    {
        public DropboxRemoteFolder(string id) : base(id)
        {
        }

        /// <summary>
        /// The five flags are independent booleans, and nothing here stops several of them being
        /// true together.
        /// </summary>
        public bool SharedWithMe { get; set; }
        public bool TeamSpace { get; set; }
        public bool SharedFolder { get; set; }
        public bool MountedFolder { get; set; }
        public bool PersonalFolder { get; set; }
    }
    public class DropboxRemoteFile : RemoteFile
    {
        public DropboxRemoteFile(string id) : base (id)
        {
        }

        public bool ExplicitySharedFile { get; set; }
    }
}
