/*
 * Groups changes to a mind map into a single undoable host transaction, with one reference-counted
 * entry per map identifier. A lazily created singleton keeps these entries in a concurrent
 * dictionary. The first Start on an entry begins the host transaction, and each later Start joins
 * it. Each End undoes one Start, and the host transaction ends when the count returns to zero.
 * After the manager is disposed the dictionary is null, so every lookup quietly returns null,
 * false or nothing.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Linq;

namespace MMSharePointConnector.MMHelpers
{
    internal class TransactionManager : IDisposable
    {
        private TransactionManager() { }

        #region Fields

        /// <summary>
        /// One entry per map identifier. Dispose swaps in null, which the ?. operators in the
        /// methods below rely on.
        /// </summary>
        private ConcurrentDictionary<string, AsyncTransaction> m_transactions =
            new ConcurrentDictionary<string, AsyncTransaction>();

        #endregion

        #region Public Properties

        internal static TransactionManager Instance => s_instance.Value;
        internal static bool IsInstanceCreated => s_instance.IsValueCreated;

        #endregion

        #region Internal Methods

        /// <summary>
        /// Returns the existing entry for the map or adds a new one. It returns null after the
        /// manager has been disposed. An empty identifier makes the AsyncTransaction constructor
        /// throw.
        /// </summary>
        internal IMultiActionTransaction CreateTransaction(string mapIdentifier)
        {
            return m_transactions?.GetOrAdd(
                mapIdentifier,
                (key) => new AsyncTransaction(key));
        }

        /// <summary>
        /// Runs action inside the map's transaction. When finishTransaction is true and the start
        /// succeeded, the transaction is ended at once. Otherwise a successful start leaves the
        /// count raised, and the caller must call End on the returned transaction. The
        /// non-short-circuit &amp; has no side effect here, since both operands are plain bools.
        /// </summary>
        internal (IMultiActionTransaction Transaction, bool Success) PerformTransaction(
            string mapIdentifier,
            ITransactionEvents_ExecuteEventHandler action,
            string caption,
            bool finishTransaction)
        {
            var transaction = CreateTransaction(mapIdentifier);
            var success = false;
            try
            {
                if (transaction != null)
                {
                    success = transaction.Start(action, caption);
                }
            }
            finally
            {
                if (finishTransaction & success)
                {
                    transaction.End();
                }
            }
            return (transaction, success);
        }

        /// <summary>
        /// Removes the map's entry and disposes it, which ends any open host transaction. An
        /// unknown identifier does nothing.
        /// </summary>
        internal void RemoveTransaction(string mapIdentifier)
        {
            if (m_transactions?.TryRemove(mapIdentifier, out var transaction) == true)
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// True only when an entry exists and at least one Start has not yet been matched by an
        /// End.
        /// </summary>
        internal bool HasStartedTransaction(string mapIdentifier)
        {
            var hasTransactionStarted = false;
            if (m_transactions?.TryGetValue(mapIdentifier, out var transaction) == true)
            {
                hasTransactionStarted = transaction.IsExecuting;
            }
            return hasTransactionStarted;
        }

        #endregion

        #region Private/Protected/Generic

        private class AsyncTransaction : IMultiActionTransaction, IDisposable
        {
            /// <summary>
            /// Number of Start calls not yet matched by End. The host transaction exists only while
            /// this is above zero.
            /// </summary>
            private int m_usageCount = 0;
            private Transaction m_transaction;
            private string m_mapIdentifier = string.Empty;
            private object m_lock = new object();

            #region Constructors

            internal AsyncTransaction(string mapIdentifier)
            {
                if (string.IsNullOrEmpty(mapIdentifier))
                    throw new ArgumentException("'documentInstanceId' cannot be empty.");
                m_mapIdentifier = mapIdentifier;
            }

            #endregion

            internal bool IsExecuting => m_usageCount > 0;

            /// <summary>
            /// Returns false without touching the count when the map can't be found or is no longer
            /// valid. If action throws, End undoes this call's increment before the exception is
            /// rethrown, so a failed call does not keep the transaction open.
            /// </summary>
            public bool Start(ITransactionEvents_ExecuteEventHandler action, string caption)
            {
                using (var map = ComUtilities.CreateComObjectWrapper(MMUtils.GetMap(m_mapIdentifier)))
                {
                    if (map.Item?.IsValid != true)
                    {
                        return false;
                    }

                    lock (m_lock)
                    {
                        // Only the call that moves the count from 0 to 1 creates and begins the
                        // undoable transaction. Nested callers reuse it; for example, two Starts
                        // give a count of 2 and one host transaction.
                        if (++m_usageCount == 1)
                        {
                            m_transaction = map.Item.NewTransaction(caption);
                            m_transaction.IsUndoable = true;
                            m_transaction.UndoCaption = caption;
                            m_transaction.Begin();
                        }
                    }

                    try
                    {
                        action(map.Item);
                    }
                    catch (OperationCanceledException)
                    {
                        _ = End();
                        throw;
                    }
                    catch (Exception ex)
                    {
                        Logging.LogException(ex);
                        _ = End();
                        throw;
                    }
                }
                return true;
            }

            /// <summary>
            /// Returns the remaining count; a call at zero returns 0 and changes nothing. From a
            /// count of 2, the first End returns 1 and leaves the host transaction open, and the
            /// second returns 0 after ending and releasing it.
            /// </summary>
            public int End()
            {
                var count = 0;
                lock (m_lock)
                {
                    if(m_usageCount == 0)
                    {
                        return count;
                    }
                    if ((count = --m_usageCount) == 0)
                    {
                        try
                        {
                            m_transaction.End();
                        }
                        finally
                        {
                            ComUtilities.Release(m_transaction);
                            m_transaction = null;
                        }
                    }
                }
                return count;
            }

            /// <summary>
            /// Detaches the transaction and resets the state under the lock, then ends the
            /// transaction outside it only if the host still reports it executing. Errors there go
            /// only to debug output.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (disposing)
                {
                    Transaction transaction = null;
                    lock (m_lock)
                    {
                        transaction = m_transaction;
                        m_transaction = null;
                        m_mapIdentifier = string.Empty;
                        m_usageCount = 0;
                    }
                    if (transaction?.IsExecuting == true)
                    {
                        try
                        {
                            transaction.End();
                            ComUtilities.Release(transaction);
                        }
                        catch (Exception ex)
                        {
                            Debug.WriteLine(ex.Message);
                        }
                    }
                }
            }

            public void Dispose()
            {
                Dispose(true);
            }
        }

        /// <summary>
        /// Created on first access to Instance. IsInstanceCreated lets callers check for it without
        /// creating it.
        /// </summary>
        private static Lazy<TransactionManager> s_instance = new Lazy<TransactionManager>(() => new TransactionManager());

        /// <summary>
        /// Interlocked.Exchange takes the dictionary and sets the field to null in one step, so a
        /// second Dispose finds null and does nothing. Every remaining entry is then disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                var transactions = System.Threading.Interlocked
                    .Exchange(ref m_transactions, null)
                    ?.Values;

                foreach (var transaction in transactions ?? Enumerable.Empty<AsyncTransaction>())
                {
                    transaction.Dispose();
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion
    }
}
