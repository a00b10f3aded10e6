/*
 * Guards that run setup when constructed and cleanup on Dispose, for use in a using block.
 */
using System;

namespace Elnerex
{
    public sealed class RAIIGuard : IDisposable
    {
        /// <summary>
        /// init runs at once if it is not null, and a null cleanup makes Dispose do nothing.
        /// </summary>
        public RAIIGuard(Action init, Action cleanup)
        {
            Cleanup = cleanup;
            if (init != null)
            {
                init();
            }
        }

        private Action Cleanup { get; set; }

        #region RAII implementation

        private bool m_disposedValue;
        private void Dispose(bool disposing)
        {
            // The flag makes cleanup run at most once, however often Dispose is called.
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

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }

        #endregion
    }

    public sealed class RAIIGuard<T> : IDisposable
    {
        public RAIIGuard(Func<T> init, Action<T> cleanup)
        {
            Cleanup = cleanup;
            // init is called directly, so it must not be null. cleanup receives whatever Resource
            // holds at Dispose time.
            Resource = init();
        }

        public T Resource { get; set; }

        private Action<T> Cleanup { get; set; }

        #region RAII implementation

        public void Dispose()
        {
            // There is no flag here, so each Dispose call runs cleanup again.
            Cleanup?.Invoke(Resource);
        }

        #endregion
    }
}
