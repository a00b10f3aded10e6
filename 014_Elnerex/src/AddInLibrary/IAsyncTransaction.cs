using System;
using System.Threading.Tasks;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// The handler gets the map (an IMapReader and IMapWriter) and does its writes there; the
    /// returned task ends when the work is done.
    /// </summary>
    public delegate Task TransactionDoWorkAsyncEventHandler(object map);

    /// <summary>
    /// Groups the writes of DoWorkAsync into one undo step of the map. Commit closes the step made
    /// so far and opens the next, so a long import is undone in parts.
    /// </summary>
    public interface IAsyncTransaction : IDisposable
    {
        event TransactionDoWorkAsyncEventHandler DoWorkAsync;

        Task<bool> StartAsync();
        bool Commit();
    }
}
