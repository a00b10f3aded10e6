/*
 * Adds counts of contained files and subfolders to the shared record fields.
 */
namespace Elnerex.Wildcat.RestClient
{
    internal interface IWildcatFolderData : IWildcatRecord
    {
        int FileCount { get; }
        int SubFolderCount { get; }
    }
}
