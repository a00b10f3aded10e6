/*
 * Enumerates the kinds of REST operation a request can represent; each request class reports one
 * through its RequestType override, for example GetAccount or GetUser.
 */
namespace Elnerex.Wildcat.RestClient
{
    // The type of a rest request.
    public enum RestRequestType
    {
        /// <summary>
        /// Unspecified is pinned to -1, so Connect becomes 0 and each later member counts up by
        /// one; inserting a member shifts the numeric value of every member after it.
        /// </summary>
        Unspecified = -1,
        Connect,
        Disconnect,
        Ping,
        GetFile,
        GetFiles,
        SearchFiles,
        DeleteFile,
        UploadFile,
        RenameFile,
        UpdateContent,
        DownloadFile,
        GetFolder,
        GetFolders,
        RenameFolder,
        DeleteFolder,
        CreateFolder,
        MoveRecords,
        CopyRecords,
        DeleteRecords,
        DestroyRecords,
        UndeleteRecords,
        GetVersionList,
        CreateFileVersion,
        DeleteFileVersion,
        ChangeFileVersionDescription,
        PromoteFileVersion,
        DownloadFileVersion,
        CheckIn,
        CheckOut,
        UndoCheckIn,
        GetUser,
        GetAccountUsers,
        GetContacts,
        GetAclLists,
        UpdateAcl,
        AddContact,
        GetAccount,
        GetMapLimitReachedStatus,
        GetMftItems,
        DownloadMftFile,
        DownloadMftImage
    }
}
