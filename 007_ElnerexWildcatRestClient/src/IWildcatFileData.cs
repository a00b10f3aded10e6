/*
 * Extends the shared record fields with file-only data: content URL, check-out state, holder and
 * date, and a sync version.
 */
using System;

namespace Elnerex.Wildcat.RestClient
{
    internal interface IWildcatFileData : IWildcatRecord
    {
        string ContentUrl { get; }
        bool CheckedOut { get; }
        DateTime CheckedOutDate { get; }
        string CheckedOutBy { get;}
        int SyncVersion { get; }
    }
}
