using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Paging of Jira collection requests: by continuation token (Cloud search) or by start index
    /// and page size with several pages requested at once.
    /// </summary>
    internal static class JiraApi
    {
        /// <summary>
        /// The number of items a chunk holds.
        /// </summary>
        internal delegate int ChunkCollectionSize<T>(T chunk);

        /// <summary>
        /// Joins the next chunk to the chunks so far (null before the first) and returns the result.
        /// </summary>
        internal delegate T MergeChunkCollections<T>(T chunks, T nextChunk);

        /// <summary>
        /// Requests pages with the token the previous page returned (null for the first), until a
        /// page gives no token or maxItemCount items are in.
        /// </summary>
        internal static async Task<T> DoContinuationCollectionRequestAsync<T>(
            Func<string, Task<Tuple<T, string>>> request,
            ChunkCollectionSize<T> chunkSize,
            MergeChunkCollections<T> mergeChunks,
            int maxItemCount) where T : class
        {
            T result = null;
            string pageToken = null;
            var itemCount = 0;
            do
            {
                var (chunk, nextPageToken) = await request(pageToken);
                if (chunk == null)
                {
                    break;
                }
                result = mergeChunks(result, chunk);
                itemCount += chunkSize(chunk);
                pageToken = nextPageToken;
            }
            while (!string.IsNullOrEmpty(pageToken) && itemCount < maxItemCount);
            return result;
        }

        /// <summary>
        /// Requests the first page to learn the total, then the other pages up to maxItemCount,
        /// at most maxParallelRequests at a time, and merges the pages in their order.
        /// </summary>
        internal static async Task<T> DoPageCollectionRequestAsync<T>(
            Func<int, int, Task<Tuple<T, int>>> request,
            ChunkCollectionSize<T> chunkSize,
            MergeChunkCollections<T> mergeChunks,
            int itemStartIndex,
            int maxItemCount,
            int maxCollectionSize,
            int maxParallelRequests) where T : class
        {
            var (firstChunk, total) = await request(itemStartIndex, Math.Min(maxCollectionSize, maxItemCount));
            if (firstChunk == null)
            {
                return null;
            }
            var end = Math.Min(total, itemStartIndex + maxItemCount);
            var starts = new List<int>();
            for (var start = itemStartIndex + chunkSize(firstChunk); start < end && chunkSize(firstChunk) > 0; start += maxCollectionSize)
            {
                starts.Add(start);
            }
            using (var throttler = new SemaphoreSlim(Math.Max(1, maxParallelRequests)))
            {
                var pages = starts.Select(async start =>
                {
                    await throttler.WaitAsync();
                    try
                    {
                        return (await request(start, Math.Min(maxCollectionSize, end - start))).Item1;
                    }
                    finally
                    {
                        throttler.Release();
                    }
                }).ToList();
                var result = mergeChunks(null, firstChunk);
                foreach (var page in await Task.WhenAll(pages))
                {
                    if (page != null)
                    {
                        result = mergeChunks(result, page);
                    }
                }
                return result;
            }
        }

        /// <summary>
        /// DoPageCollectionRequestAsync for requests that return a page of items and the total.
        /// </summary>
        internal static async Task<IEnumerable<T>> DoPageRequestAsync<T>(
            Func<int, int, Task<Tuple<IEnumerable<T>, int>>> request,
            int itemStartIndex,
            int maxItemCount,
            int maxCollectionSize,
            int maxParallelRequests)
        {
            var items = await DoPageCollectionRequestAsync<List<T>>(
                async (start, count) =>
                {
                    var (page, total) = await request(start, count);
                    return Tuple.Create(page?.ToList() ?? new List<T>(), total);
                },
                chunk => chunk.Count,
                (chunks, next) =>
                {
                    if (chunks == null)
                    {
                        return next;
                    }
                    chunks.AddRange(next);
                    return chunks;
                },
                itemStartIndex, maxItemCount, maxCollectionSize, maxParallelRequests);
            return items ?? Enumerable.Empty<T>();
        }
    }
}
