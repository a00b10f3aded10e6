/*
 * Shared settings for remote file handling: filename length limit, stream buffer size, and the
 * size, timeout and timeout method used per download chunk.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    internal static class RemoteConstants
    {
        internal const string Entropy = @"ENTROPY_PLACEHOLDER";
        internal static int MaxFilenameLength = 105;
        internal static int FileBufferSize = 4096;
        /// <summary>
        /// 1024 * 64 = 65536 bytes per chunk.
        /// </summary>
        internal static int DownloadChunkSize = 1024 * 64; // 64kb
        internal static TimeSpan DownloadChunkTimeout = TimeSpan.FromSeconds(100);
        internal static Elnerex.IO.Utilities.StreamExtension.TimeOutMethod DownloadChunkTimeoutMethod
            = Elnerex.IO.Utilities.StreamExtension.TimeOutMethod.CancelToken;
    }
}
