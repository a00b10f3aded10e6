/*
 * Keeps one slot per kind of viewer worker thread and lets callers start, restart, wait on or
 * abort the thread in a slot. Callers pick a slot by a ViewerThreads value: GetThread reads the
 * slot's current thread, and InitializeThread creates a new background thread and stores it there,
 * so a slot holds only the latest thread started for it. StartThread aborts a busy predecessor
 * before replacing it, while the JoinThread overload that takes a target waits for the predecessor
 * to finish first. Dispose aborts running threads and clears every slot. The slots are plain
 * fields, read and written without locks.
 */
using System;
using System.Threading;

namespace MindManagerViewer
{
    public class ThreadsManager : IDisposable
    {
        /// <summary>
        /// Each member selects one private thread field in GetThread and InitializeThread, one to
        /// one across all eight.
        /// </summary>
        public enum ViewerThreads
        {
            ThreadPolling = 0,
            ThreadDiving,
            ThreadActivatedDocument,
            ThreadActivatedBrowser,
            ThreadDeactivatedDocument,
            ThreadOpenedDocument,
            ThreadClosedDocument,
            ThreadSavedDocument
        }

        /// <summary>
        /// Each field holds the last thread created for its slot, or null before the first start
        /// and after Dispose; a finished thread stays here until it is replaced.
        /// </summary>
        private Thread _threadPolling = null;
        private Thread _threadDiving = null;
        private Thread _threadActivatedDocument = null;
        private Thread _threadActivatedBrowser = null;
        private Thread _threadDeactivatedDocument = null;
        private Thread _threadOpenedDocument = null;
        private Thread _threadClosedDocument = null;
        private Thread _threadSavedDocument = null;

        public ThreadsManager()
        {
        }

        /// <summary>
        /// Only a thread blocked in a sleep, wait or join is aborted; a running, unstarted or
        /// stopped thread is left as is. The slot is not cleared, so the aborted thread stays
        /// referenced until the next start.
        /// </summary>
        public void AbortThreadIfSleeping(ViewerThreads threadEnum)
        {
            Thread thread = GetThread(threadEnum);
            if (thread != null && StateOf(thread) == ThreadState.WaitSleepJoin)
                thread.Abort();
        }

        public void StartThread(ViewerThreads threadEnum, ApartmentState threadState, ParameterizedThreadStart target,
            object threadParameter)
        {
            // An older thread that is running or blocked is aborted before a new one takes its
            // slot. Abort does not wait for that thread to end before the new one starts.
            Thread thread = GetThread(threadEnum);
            if (thread != null)
                if (StateOf(thread) == ThreadState.Running || StateOf(thread) == ThreadState.WaitSleepJoin)
                    thread.Abort();

            // The apartment state has to be set before Start, because a started thread can no
            // longer change it.
            thread = InitializeThread(threadEnum, target);
            thread.SetApartmentState(threadState);
            thread.Start(threadParameter);
            // The state read right after Start depends on timing and includes the Background flag,
            // for example "Background, Running".
            System.Diagnostics.Trace.WriteLine("Tread state after start - " + thread.ThreadState.ToString());
        }

        public void JoinThread(ViewerThreads threadEnum, ApartmentState threadState, ParameterizedThreadStart target,
            object threadParameter)
        {
            // Unlike StartThread, this blocks the caller until the previous thread in the slot
            // ends, so work of one kind runs in sequence.
            Thread thread = GetThread(threadEnum);
            if (thread != null)
                if (StateOf(thread) == ThreadState.Running || StateOf(thread) == ThreadState.WaitSleepJoin)
                    thread.Join();

            thread = InitializeThread(threadEnum, target);
            thread.SetApartmentState(threadState);
            thread.Start(threadParameter);
        }

        /// <summary>
        /// Waits only when the state is exactly Running; a thread blocked in a sleep or wait is not
        /// joined, and the call returns at once.
        /// </summary>
        public void JoinThread(ViewerThreads threadEnum)
        {
            Thread thread = GetThread(threadEnum);
            if (thread != null)
                if (StateOf(thread) == ThreadState.Running)
                    thread.Join();
        }

        /// <summary>
        /// The thread's state without the Background flag, which every worker here carries.
        /// </summary>
        private static ThreadState StateOf(Thread thread)
        {
            // Example: a sleeping background thread reports Background|WaitSleepJoin, 4|32 = 36;
            // masking with ~4 leaves 32, so the equality checks against WaitSleepJoin match.
            return thread.ThreadState & ~ThreadState.Background;
        }

        private Thread GetThread(ViewerThreads threadEnum)
        {
            // A value outside the eight members yields null, which callers treat as no thread.
            switch (threadEnum)
            {
                case ViewerThreads.ThreadPolling:
                    return _threadPolling;
                case ViewerThreads.ThreadDiving:
                    return _threadDiving;
                case ViewerThreads.ThreadActivatedDocument:
                    return _threadActivatedDocument;
                case ViewerThreads.ThreadActivatedBrowser:
                    return _threadActivatedBrowser;
                case ViewerThreads.ThreadDeactivatedDocument:
                    return _threadDeactivatedDocument;
                case ViewerThreads.ThreadOpenedDocument:
                    return _threadOpenedDocument;
                case ViewerThreads.ThreadClosedDocument:
                    return _threadClosedDocument;
                case ViewerThreads.ThreadSavedDocument:
                    return _threadSavedDocument;
                default:
                    return null;
            }
        }

        private Thread InitializeThread(ViewerThreads threadEnum, ParameterizedThreadStart target)
        {
            // Each case builds a fresh background thread, stores it in the slot's field and
            // returns it, dropping the old reference; background threads do not keep the process
            // alive once foreground threads end.
            switch (threadEnum)
            {
                case ViewerThreads.ThreadPolling:
                    Thread ret;
                    _threadPolling = ret = new Thread(target) {IsBackground = true};
                    return ret;

                case ViewerThreads.ThreadDiving:
                    Thread ret1;
                    _threadDiving = ret1 = new Thread(target) {IsBackground = true};
                    return ret1;

                case ViewerThreads.ThreadActivatedDocument:
                    Thread ret2;
                    _threadActivatedDocument = ret2 = new Thread(target) {IsBackground = true};
                    return ret2;

                case ViewerThreads.ThreadActivatedBrowser:
                    Thread ret3;
                    _threadActivatedBrowser = ret3 = new Thread(target) {IsBackground = true};
                    return ret3;

                case ViewerThreads.ThreadDeactivatedDocument:
                    Thread ret4;
                    _threadDeactivatedDocument = ret4 = new Thread(target) {IsBackground = true};
                    return ret4;

                case ViewerThreads.ThreadOpenedDocument:
                    Thread ret5;
                    _threadOpenedDocument = ret5 = new Thread(target) {IsBackground = true};
                    return ret5;

                case ViewerThreads.ThreadClosedDocument:
                    Thread ret6;
                    _threadClosedDocument = ret6 = new Thread(target) {IsBackground = true};
                    return ret6;

                case ViewerThreads.ThreadSavedDocument:
                    Thread ret7;
                    _threadSavedDocument = ret7 = new Thread(target) {IsBackground = true};
                    return ret7;

                default:
                    return null;
            }
        }

        /// <summary>
        /// Only a thread in the plain Running state is aborted and logged; blocked, unstarted or
        /// finished threads are skipped.
        /// </summary>
        private void AbortThread(Thread thread, String threadName)
        {
            if (thread != null && StateOf(thread) == ThreadState.Running)
            {
                thread.Abort();
                Log.Logger.Info(string.Format("{0} aborted.", threadName));
            }
        }

        /// <summary>
        /// After the aborts, every field is set to null, so GetThread then returns null and later
        /// starts create new threads.
        /// </summary>
        public void Dispose()
        {
            AbortThread(_threadActivatedBrowser, "Browser Activated thread");
            AbortThread(_threadActivatedDocument, "Document Activated thread");
            AbortThread(_threadClosedDocument, "Document Closed thread");
            AbortThread(_threadOpenedDocument, "Document Opened thread");
            AbortThread(_threadSavedDocument, "Document Saved thread");
            AbortThread(_threadPolling, "Polling thread");
            AbortThread(_threadDiving, "Diving thread");
            AbortThread(_threadDeactivatedDocument, "Document Deactivated thread");

            _threadActivatedBrowser = null;
            _threadActivatedDocument = null;
            _threadDeactivatedDocument = null;
            _threadDiving = null;
            _threadOpenedDocument = null;
            _threadPolling = null;
            _threadSavedDocument = null;
            _threadClosedDocument = null;
        }
    }
}
