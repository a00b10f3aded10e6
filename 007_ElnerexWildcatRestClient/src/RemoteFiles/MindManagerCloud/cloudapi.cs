/*
 * Collects the string constants shared by the cloud storage client: the URL scheme for item
 * addresses, the API path, the path delimiter and root, action and type values for requests, and
 * the JSON field and query names that the data contracts bind to through DataMember. Changing a
 * value here changes the wire name of every member that uses it.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal class CloudApi
    {
        /// <summary>
        /// Prefix of the item URLs that RemoteFileUtils.CreateUrl builds from an item id in the
        /// conversion extensions.
        /// </summary>
        internal const string SchemeName = "mj-mmcloud";

        internal const string ApiPath = "storage";

        // Determines what kind of delimeter to use.
        internal const string UrlPathDelimeter = "/";

        internal const string RootPath = "/";

        // URL keys
        internal const string Id = "id";
        internal const string Action = "action";
        internal const string ActionInit = "init";
        internal const string ActionCheck = "check";
        internal const string ActionCopy = "copy";
        internal const string ActionInfo = "info";
        internal const string ActionList = "list";
        internal const string ActionRename = "rename";
        internal const string ActionMove = "move";
        /// <summary>
        /// Own and shared also name the two sections of a list reply; file and folder decide IsFile
        /// and IsFolder on an item.
        /// </summary>
        internal const string Type = "type";
        internal const string TypeOwn = "own";
        internal const string TypeShared = "shared";
        internal const string TypeAll = "all";
        internal const string TypeFile = "file";
        internal const string TypeFolder = "folder";
        internal const string TypeShare = "share";
        internal const string TypePermissions = "permissions";
        internal const string TypeMeta = "meta";

        // Query keys
        internal const string ErrorMessage = "error_message";
        internal const string ErrorCode = "error_code";
        internal const string Children = "children";
        internal const string DesiredBaseName = "desiredBaseName";
        internal const string DestinationPath = "destinationPath";
        /// <summary>
        /// Field of the name-check reply that holds the proposed valid name.
        /// </summary>
        internal const string FileNameBase = "fileNameBase";
        internal const string Email = "email";
        internal const string Emails = "emails";
        internal const string Info = "info";
        internal const string Name = "name";

        // Account
        internal const string FirstName = "firstName";
        internal const string LastName = "lastName";
        /// <summary>
        /// Read into CloudAccount.UserName.
        /// </summary>
        internal const string Username = "username";

        internal const string Link = "link";
        internal const string Meta = "meta";
        internal const string Hash = "hash";
        internal const string Owner = "owner";
        internal const string Path = "path";
        internal const string Permission = "permission";
        internal const string Permissions = "permissions";
        internal const string Size = "size";
        /// <summary>
        /// These three are the query keys of the share page address built by ShareFileViewModel.
        /// </summary>
        internal const string FileId = "file_id";
        internal const string IdToken = "id_token";
        internal const string Lang = "lang";
        internal const string CreatedAt = "createdAt";
        internal const string UpdatedAt = "updatedAt";
        internal const string CanRead = "canRead";
        internal const string CanWrite = "canWrite";
        /// <summary>
        /// Nullable on CloudPermission, so a reply without it leaves IsOwner null.
        /// </summary>
        internal const string IsOwner = "isOwner";
        internal const string SharedByEmail = "sharedByEmail";
        internal const string SharedByLink = "sharedByLink";

        // Pagination
        internal const string Limit = "limit";
        internal const string Offset = "offset";
        /// <summary>
        /// Field of download and upload replies that holds the item's service URL.
        /// </summary>
        internal const string Url = "url";
        /// <summary>
        /// Item contracts read their Id from this field; Id is used by the account record.
        /// </summary>
        internal const string Uuid = "uuid";
    }
}
