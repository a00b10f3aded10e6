/*
 * Builds map-event subscriptions from an event mask and before/after choices; the factory itself
 * is disposable.
 */
using System;

namespace Elnerex.MmExcel.Core {
    interface IEventsFactory : IDisposable {
        IMapEvent BuildMapEvent(MapEvents mapEventsMask, bool isOnBefore, bool isOnAfter);
    }
}
