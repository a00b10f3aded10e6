/*
 * Full metadata of a remote file or folder: size, times, owner, permissions and path. EmjFields is
 * a bit set naming which optional parts are wanted; RootId and SharedWithMeId are fixed ids for
 * two special folders.
 */
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteItem : RemoteBriefItem
    {
        public const string RootId = "0";
        public const string SharedWithMeId = "1";
        [Flags]
        public enum EmjFields
        {
            Base = 0,
            Owner = 0x1,
            Permissions = 0x2,
            PathCollection = 0x4,
            Lock = 0x8,
            CheckOut = 0x10,
            /// <summary>
            /// 0x1f is the union of the five bits above (1 + 2 + 4 + 8 + 16 = 31); Base, 0, selects
            /// none.
            /// </summary>
            All = 0x1f
        }

        public RemoteItem(string id) : base(id) { }

        public ulong Size { get; set; }
        public DateTime? CreatedAt { get; set; }
        public DateTime? ModifiedAt { get; set; }
        public string CTag { get; set; }
        public RemoteUser Owner { get; set; }
        public RemotePermissions Permissions { get; set; }

        public IEnumerable<RemoteBase> PathCollection { get; set; }

        internal string ParentId { get; set; } 
    }
}
