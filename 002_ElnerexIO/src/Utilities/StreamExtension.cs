using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.IO.Utilities
{
    public static class StreamExtension
    {
        /// <summary>
        /// How a chunk that takes too long is abandoned: CancelToken cancels the read through a
        /// token that expires after the timeout.
        /// </summary>
        public enum TimeOutMethod
        {
            CancelToken,
        }

        /// <summary>
        /// Copies in chunks of chunkSize; a chunk read that exceeds chunkTimeout ends the copy
        /// with a TimeoutException. Cancelling the token ends it with OperationCanceledException.
        /// </summary>
        public static async Task CopyToAsync(this Stream source, Stream destination, int chunkSize, TimeSpan chunkTimeout, TimeOutMethod method, CancellationToken cancellationToken)
        {
            var buffer = new byte[chunkSize];
            while (true)
            {
                int read;
                using (var chunkCancel = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken))
                {
                    chunkCancel.CancelAfter(chunkTimeout);
                    try
                    {
                        read = await source.ReadAsync(buffer, 0, buffer.Length, chunkCancel.Token).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException e) when (!cancellationToken.IsCancellationRequested)
                    {
                        throw new TimeoutException("Reading a chunk of the stream timed out.", e);
                    }
                }
                if (read == 0)
                {
                    break;
                }
                await destination.WriteAsync(buffer, 0, read, cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
