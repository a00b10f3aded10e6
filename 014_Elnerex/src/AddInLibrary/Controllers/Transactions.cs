using System;
using System.Threading.Tasks;

namespace Elnerex.AddInLibrary.Controllers
{
    /// <summary>
    /// One undo step of the host map: the writes between Begin and End. Commit ends the step made
    /// so far and begins the next under the same caption.
    /// </summary>
    abstract class TransactionBase : IDisposable
    {
        private readonly MapController m_map;
        private readonly string m_caption;
        private MindManager.Interop.Transaction m_transaction;

        protected TransactionBase(MapController map, string caption)
        {
            m_map = map;
            m_caption = caption;
        }

        internal ILogger Logger { get; set; }
        protected MapController Map => m_map;

        public bool Commit()
        {
            if (m_transaction == null)
                return false;
            End();
            Begin();
            return true;
        }

        public void Dispose()
        {
            End();
        }

        protected void Begin()
        {
            m_transaction = m_map.Document.NewTransaction(m_caption);
            m_transaction.Begin();
        }

        protected void End()
        {
            m_transaction?.End();
            m_transaction = null;
        }

        /// <summary>
        /// Cancelling is no error; anything else is logged. Either way the work failed.
        /// </summary>
        protected bool Failed(Exception e)
        {
            if (!(e is OperationCanceledException))
                Logger?.LogException(e);
            return false;
        }
    }

    /// <summary>
    /// Runs DoWork with the map between Begin and End.
    /// </summary>
    class Transaction : TransactionBase, ITransaction
    {
        internal Transaction(MapController map, string caption) : base(map, caption)
        {
        }

        public event TransactionDoWorkEventHandler DoWork;

        public bool IsUndoable { get; set; } = true;

        public bool Start()
        {
            Begin();
            try
            {
                DoWork?.Invoke(Map);
                return true;
            }
            catch (Exception e)
            {
                return Failed(e);
            }
            finally
            {
                End();
            }
        }
    }

    /// <summary>
    /// Awaits each DoWorkAsync handler with the map between Begin and End; false when one fails or
    /// is cancelled.
    /// </summary>
    class AsyncTransaction : TransactionBase, IAsyncTransaction
    {
        internal AsyncTransaction(MapController map, string caption) : base(map, caption)
        {
        }

        public event TransactionDoWorkAsyncEventHandler DoWorkAsync;

        public async Task<bool> StartAsync()
        {
            Begin();
            try
            {
                if (DoWorkAsync != null)
                {
                    foreach (TransactionDoWorkAsyncEventHandler handler in DoWorkAsync.GetInvocationList())
                        await handler(Map);
                }
                return true;
            }
            catch (Exception e)
            {
                return Failed(e);
            }
            finally
            {
                End();
            }
        }
    }
}
