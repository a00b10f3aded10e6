/*
 * Disposable reader of one markers group, giving its descriptor and its markers.
 */
using System;
using System.Collections.Generic;

using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary {
    public interface IGroupReader : IDisposable {
        MarkersGroup Group { get; }
        IEnumerable<Marker> Markers { get; }
    }
}
