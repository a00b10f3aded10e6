using System;
using System.Collections.Generic;

namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// Owns the readers it hands out; disposing the application ends access to them.
    /// </summary>
    interface IApplication : IDisposable {
        ApplicationArchitecture Architecture { get; }
        IEnumerable<IMapReader> Maps { get; }
        IMapReader ActiveMap { get; }

        IMapReader CreateNewMap();
    }
}
