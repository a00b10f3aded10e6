/*
 * Disposable transaction whose DoWork handlers receive a writer object; Start and Commit each
 * return a bool.
 */
using System;

namespace Elnerex.AddInLibrary {
    public delegate void TransactionDoWorkEventHandler(object writer);

    public interface ITransaction : IDisposable {
        event TransactionDoWorkEventHandler DoWork;
        bool IsUndoable { get; set; }

        bool Start();
        bool Commit();
    }
}
