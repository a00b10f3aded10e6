/*
 * A remote item that is a folder; FolderType tells plain folders from the root, the shared-with-me
 * view and drives.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteFolder : RemoteItem
    {
        public enum EmjFolderType
        {
            Folder,
            Root,
            SharedWithMe,
            Drive
        }
        public RemoteFolder(string id) : base(id)
        {
            Type = EmjType.Folder;
        }

        public EmjFolderType FolderType { get; set; }
        public string WebUrl { get; set; }
    }
}
