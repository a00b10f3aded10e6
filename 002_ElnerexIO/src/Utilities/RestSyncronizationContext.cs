using System.Diagnostics;
using System.Threading;
using System.Windows.Forms;

namespace Elnerex.IO.Utilities
{
    /// <summary>
    /// Keeps the synchronization context of the host's UI thread, so REST continuations and posted
    /// callbacks run there. On a thread without a context that pumps WinForms messages, a WinForms
    /// context is installed; on a thread without a message loop nothing is installed, and
    /// continuations run on the thread pool.
    /// </summary>
    public static class RestSyncronizationContext
    {
        private static SynchronizationContext s_context;

        public static void SetSynchronizationContext()
        {
            if (SynchronizationContext.Current == null && Application.MessageLoop)
            {
                SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            }
            if (s_context == null && SynchronizationContext.Current != null)
            {
                s_context = SynchronizationContext.Current;
            }
        }

        /// <summary>
        /// Posts the callback to the kept context, or runs it on the thread pool when none is kept.
        /// </summary>
        public static void Post(SendOrPostCallback callback, object state)
        {
            if (s_context != null)
            {
                s_context.Post(callback, state);
            }
            else
            {
                ThreadPool.QueueUserWorkItem(s => callback(s), state);
            }
        }

        /// <summary>
        /// Reports (in debug output) a call made outside the kept context.
        /// </summary>
        public static void VerifyCurrentSynchronizationContext()
        {
            if (s_context != null && SynchronizationContext.Current != s_context)
            {
                Debug.WriteLine("RestSyncronizationContext: called outside the REST synchronization context.");
            }
        }

        public static void DisposeSynchronizationContext()
        {
            (s_context as WindowsFormsSynchronizationContext)?.Dispose();
            s_context = null;
        }
    }
}
