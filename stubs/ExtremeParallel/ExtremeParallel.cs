// Stand-in for the ExtremeParallel library (parallel and synchronization-context helpers), which is
// not served: the awaitable that leaves the caller's synchronization context, and a parallel
// for-each over asynchronous bodies with a bounded degree of parallelism, and selects over them in
// sequence or with a bounded concurrency.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace ExtremeParallel
{
    /// <summary>
    /// "await new SynchronizationContextRemover()" goes on without a synchronization context, so the
    /// continuations of the awaits after it run on the thread pool, not on the caller's (UI) thread.
    /// </summary>
    public struct SynchronizationContextRemover : INotifyCompletion
    {
        public bool IsCompleted => SynchronizationContext.Current == null;

        public void OnCompleted(Action continuation)
        {
            var previous = SynchronizationContext.Current;
            try
            {
                SynchronizationContext.SetSynchronizationContext(null);
                continuation();
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(previous);
            }
        }

        public SynchronizationContextRemover GetAwaiter()
        {
            return this;
        }

        public void GetResult()
        {
        }
    }

    public static class Parallel
    {
        /// <summary>
        /// Runs body for every item, at most degreeOfParallelism at a time, and ends when all have
        /// ended. The first failure is thrown after the running bodies end; the items not yet started
        /// are not started once a body failed or the token is cancelled.
        /// </summary>
        public static async Task ForEachAsync<T>(IEnumerable<T> source, int degreeOfParallelism, CancellationToken cancellationToken, Func<T, Task> body)
        {
            var items = new Queue<T>(source);
            var failed = false;
            var workers = Enumerable.Range(0, Math.Max(1, degreeOfParallelism)).Select(async _ =>
            {
                while (true)
                {
                    T item;
                    lock (items)
                    {
                        if (failed || items.Count == 0)
                        {
                            return;
                        }
                        item = items.Dequeue();
                    }
                    cancellationToken.ThrowIfCancellationRequested();
                    try
                    {
                        await body(item).ConfigureAwait(false);
                    }
                    catch
                    {
                        failed = true;
                        throw;
                    }
                }
            }).ToList();
            await Task.WhenAll(workers).ConfigureAwait(false);
        }

        /// <summary>
        /// Runs selector for one item after the other and gives the results in the items' order.
        /// </summary>
        public static async Task<IEnumerable<TResult>> SequenceSelectAsync<T, TResult>(IEnumerable<T> source, Func<T, Task<TResult>> selector, CancellationToken cancellationToken)
        {
            var results = new List<TResult>();
            foreach (var item in source)
            {
                cancellationToken.ThrowIfCancellationRequested();
                results.Add(await selector(item).ConfigureAwait(false));
            }
            return results;
        }

        /// <summary>
        /// Runs selector for every item, at most concurrency at a time, and gives the results in the
        /// items' order.
        /// </summary>
        public static async Task<IEnumerable<TResult>> ConcurrencySelectAsync<T, TResult>(IEnumerable<T> source, Func<T, Task<TResult>> selector, int concurrency, CancellationToken cancellationToken)
        {
            var items = source.ToList();
            var results = new TResult[items.Count];
            await ForEachAsync(Enumerable.Range(0, items.Count), concurrency, cancellationToken,
                async index => results[index] = await selector(items[index]).ConfigureAwait(false)).ConfigureAwait(false);
            return results;
        }
    }
}
