using System;

namespace Elnerex
{
    /// <summary>
    /// A disposable instance guard used to safely manage and automate initialization and cleanup of a resources/state
    /// </summary>
    internal sealed class RAIIGuard : IDisposable
    {
        private bool m_disposedValue;

        /// <summary>
        /// Cleanup is stored before init runs, but if init throws the constructor fails and no
        /// guard exists to dispose.
        /// </summary>
        internal RAIIGuard(Action init, Action cleanup)
        {
            this.Cleanup = cleanup;
            init?.Invoke();
        }

        private Action Cleanup { get; set; }

        /// <summary>
        /// Cleanup runs at most once; later Dispose calls do nothing because of the flag and the
        /// cleared delegate.
        /// </summary>
        private void Dispose(bool disposing)
        {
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

        #region IDisposable Support

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion IDisposable Support
    }

    /// <summary>
    /// A disposable instance guard for a resource that is used to safely manage and automate initialization and cleanup
    /// </summary>
    /// <typeparam name="T">The type of the guarded resource.</typeparam>
    internal sealed class RAIIGuard<T> : IDisposable
    {
        /// <summary>
        /// Init is invoked without a null check, so a null init throws here.
        /// </summary>
        internal RAIIGuard(Func<T> init, Action<T> cleanup)
        {
            this.Cleanup = cleanup;
            Resource = init.Invoke();
        }

        internal T Resource { get; set; }

        private Action<T> Cleanup { get; set; }

        #region IDisposable Support

        /// <summary>
        /// No disposed flag: each Dispose call runs cleanup again on the same resource.
        /// </summary>
        public void Dispose()
        {
            Cleanup?.Invoke(Resource);
        }

        #endregion IDisposable Support
    }
}
