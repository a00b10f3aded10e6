/*
 * Defines the contract for a remote file storage back end: signing in and out with session events
 * and tokens, capability flags, opening and saving files, and asynchronous file and folder
 * operations such as upload, download, locking, check-in, check-out, rename, move and delete. Most
 * operations take an optional IRemoteRequestHost, whose only member is a cancellation token, and
 * default it to null. IRemoteFilePlaceEx extends the contract with a concurrency limit and a
 * filtered folder listing. IRemoteFilePlaceErrorHandling separately maps an error code object to
 * error info.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public interface IRemoteFilePlace
    {
        RemoteFolder OpenFolder(IRemoteRequestHost host);
        /// <summary>
        /// Overload without a request host; the other overload receives one explicitly.
        /// </summary>
        RemoteFolder OpenFolder();
        /// <summary>
        /// Settable, unlike every other property in these interfaces, which are get-only.
        /// </summary>
        IRemoteFileClientHost Host { get; set; }
        RemoteUser CurrentUser { get; }

        event EventHandler SessionChanged;
        event EventHandler UiLoggedOut;

        string AccessToken { get; }
        string RefreshToken { get; }

        /// <summary>
        /// Read-only capability flags, so callers can only query which lock, check-out, override
        /// and version features are reported.
        /// </summary>
        bool IsLockSupported { get; }
        bool IsManualLockSupported { get; }
        bool IsCheckOutSupported { get; }
        bool IsCheckOutRequired { get; }
        bool IsOverrideSupported { get; }
        bool IsDiscardCheckOutSupported { get; }
        bool IsVersionSupported { get; }

        bool Login(IRemoteRequestHost requestHost = null);

        /// <summary>
        /// Credential overload; the other Login takes only an optional request host. Both report
        /// success as a bool.
        /// </summary>
        bool Login(string domain, string username, string password, IRemoteRequestHost requestHost = null);

        void Logout(IRemoteRequestHost requestHost = null);

        RemoteFile OpenFile(IRemoteRequestHost requestHost = null, EmjOpenFileMode mode = EmjOpenFileMode.Open, List<string> fileExtensions = null);

        /// <summary>
        /// filename is passed by ref, so the implementation can replace the caller's value;
        /// selectedExistingFile is always assigned, as out parameters must be.
        /// </summary>
        RemoteItem SaveFile(ref string filename, out bool selectedExistingFile, IRemoteRequestHost requestHost = null, List<string> fileExtensions = null);

        void ShareFile(string fileId, IRemoteRequestHost requestHost = null);
        void ManagePermissions(string fileId, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<RemoteFile> GetFileInfoAsync(string fileId, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<RemoteFolder> GetFolderInfoAsync(string folderId, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost = null);
        /// <summary>
        /// Marked Obsolete, so each use is flagged at build time; IRemoteFilePlaceEx declares
        /// GetFolderBriefItemsAsync for folder listings.
        /// </summary>
        [Obsolete]
        System.Threading.Tasks.Task<List<RemoteItem>> GetFolderItemsAsync(string folderId, RemoteItem.EmjFields requiredFields, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<RemoteFile> CreateFileAsync(string path, string folderId, string filename, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<RemoteFile> UploadFileAsync(string path, string fileId, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> DownloadFileAsync(string path, string fileId, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> LockFileAsync(string fileId, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> UnlockFileAsync(string fileId, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<RemoteFile> CheckInFileAsync(string fileId, string comment = "", IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> CheckOutFileAsync(string fileId, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> DiscardCheckOutAsync(string fileId, IRemoteRequestHost requestHost = null);
        /// <summary>
        /// Deletion takes both the item id and its name; the rename methods likewise take both new
        /// and old names.
        /// </summary>
        System.Threading.Tasks.Task<bool> DeleteFileAsync(string itemId, string name, IRemoteRequestHost requestHost = null);
        System.Threading.Tasks.Task<bool> DeleteFolderAsync(string itemId, string name, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<RemoteFolder> CreateFolderAsync(string name, string parentId, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<bool> RenameFileAsync(string itemId, string newName, string oldName, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<bool> RenameFolderAsync(string itemId, string newName, string oldName, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<bool> MoveToFolderAsync(string itemId, string itemName, string newPath, IRemoteRequestHost requestHost = null);

        System.Threading.Tasks.Task<bool> InitAsync(IRemoteRequestHost requestHost = null);
        /// <summary>
        /// pathName is by ref so it can be changed in place; isFileName defaults to true unless the
        /// caller passes false.
        /// </summary>
        bool ValidatePathName(ref string pathName, bool isFileName = true);
        CopyLinkIntroductionResult ShowCopyLinkIntroduction(string fileId);
    }

    /// <summary>
    /// Interface for IRemoteFilePlace error handling if overridden.
    /// </summary>
    public interface IRemoteFilePlaceErrorHandling
    {
        /// <summary>
        /// Returns the error info for the given code.
        /// </summary>
        IRemoteErrorInfo GetErrorInfo(object code);
    }

    /// <summary>
    /// Implementers must supply every IRemoteFilePlace member as well as the two below.
    /// </summary>
    public interface IRemoteFilePlaceEx : IRemoteFilePlace
    {
        /// <summary>
        /// Gets the maximum number of concurrent requests allowed when fetching metadata across multiple folders.
        /// </summary>
        int MaxConcurrencyCount { get; }

        /// <summary>
        /// Both callbacks are optional: filterAction takes a RemoteBriefItem and returns a bool,
        /// and processAction takes a RemoteItem.
        /// </summary>
        System.Threading.Tasks.Task<List<RemoteItem>> GetFolderBriefItemsAsync(RemoteItem folder, RemoteItem.EmjFields requiredFields, Func<RemoteBriefItem, bool> filterAction = null, Action<RemoteItem> processAction = null, IRemoteRequestHost requestHost = null);
    }

    /// <summary>
    /// Carries only a cancellation token; most operations above accept it and default it to null.
    /// </summary>
    public interface IRemoteRequestHost
    {
        System.Threading.CancellationToken CancellationToken { get; }

    }
}
