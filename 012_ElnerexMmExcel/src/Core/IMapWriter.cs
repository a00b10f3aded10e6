using System;

namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// Writing happens through transactions rather than directly on the map.
    /// </summary>
    internal interface IMapWriter : IDisposable {
        bool Activate();

        /// <summary>
        /// A null name leaves the choice of transaction name to the implementation.
        /// </summary>
        ITransaction CreateTransaction(string transactionName = null);
    }
}
