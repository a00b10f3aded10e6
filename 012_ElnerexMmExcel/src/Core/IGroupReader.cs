using System;
using System.Collections.Generic;

namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// Disposable because it wraps a markers group; dispose it when done reading markers.
    /// </summary>
    interface IGroupReader : IDisposable {
        MarkersGroup Group { get; }
        IEnumerable<Marker> Markers { get; }
    }
}
