using System;
using System.Collections.Generic;

using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary {
    /// <summary>
    /// Owns the readers it hands out; disposing the application ends access to them.
    /// </summary>
    public interface IApplication : IDisposable {
        ApplicationArchitecture Architecture { get; }
        IEnumerable<IMapReader> Maps { get; }
        IMapReader ActiveMap { get; }

        IMapReader CreateNewMap();

        /// <summary>
        /// A new snapshot of the host's options; dispose it when read.
        /// </summary>
        IApplicationOptions ApplicationOptions { get; }
    }
}
