using System;

namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// The writer is passed as object, so handlers must cast it to the type they expect.
    /// </summary>
    delegate void TransactionDoWorkEventHandler(object writer);

    interface ITransaction : IDisposable {
        event TransactionDoWorkEventHandler DoWork;
        /// <summary>
        /// IsUndoable is settable; set it before Start so the setting applies to the work done.
        /// </summary>
        bool IsUndoable { get; set; }

        /// <summary>
        /// Start and Commit report success as bool; check both before treating the work as applied.
        /// </summary>
        bool Start();
        bool Commit();
    }
}
