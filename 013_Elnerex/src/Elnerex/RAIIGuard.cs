/*
 * Wraps a setup action and a teardown action in an IDisposable, so a using block runs the teardown
 * when it exits. The non-generic guard runs its cleanup at most once. The generic guard hands the
 * value returned by init to cleanup.
 */
using System;

namespace Elnerex
{
    /// <summary>
    /// Treat rejection and e.g. locks more gracefully:
    /// 
    /// using( new RAIIGuard(
    ///         init: () => System.Threading.Monitor.Enter(list),
    ///         cleanup: () => System.Threading.Monitor.Exit(list)
    ///         ) ) {
    ///   // do your stuff
    /// }
    /// </summary>
    internal sealed class RAIIGuard : IDisposable
    {
        private bool m_disposedValue;

        internal RAIIGuard(Action init,
            Action cleanup)
        {
            // Cleanup is stored before init runs. If init throws, no guard is returned, so cleanup
            // never runs.
            Cleanup = cleanup;
            init?.Invoke();
        }

        private Action Cleanup { get; set; }

        private void Dispose(bool disposing)
        {
            // The flag makes a repeated Dispose call do nothing.
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    Cleanup?.Invoke();
                    Cleanup = null;
                }

                m_disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
    }

    internal sealed class RAIIGuard<T> : IDisposable
    {
        internal RAIIGuard(Func<T> init,
            Action<T> cleanup)
        {
            Cleanup = cleanup;
            Resource = init();
        }

        internal T Resource { get; set; }

        private Action<T> Cleanup { get; set; }

        public void Dispose()
        {
            // There is no disposed flag here, so each Dispose call invokes cleanup again with the
            // same Resource.
            Cleanup?.Invoke(Resource);
        }
    }
}
