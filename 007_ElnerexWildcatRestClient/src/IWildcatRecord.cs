/*
 * Carries identity, parent and account ids, path, audit names and dates, a soft-delete flag and
 * two string lists, Permissions and Veto; IWildcatFileData and IWildcatFolderData extend it.
 */
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    // Base data shared by files and folders.
    internal interface IWildcatRecord
    {
        string Id { get; }
        string ParentId { get; }
        string AccountRefId { get; }
        string Path { get; }
        string Name { get; }
        string CreatedBy { get; }
        string ModifiedBy { get; }
        bool SoftDeleted { get; }
        DateTime CreatedDate { get; }
        DateTime ModifiedDate { get; }
        List<string> Permissions { get; }
        List<string> Veto { get; }
    }
}
