/*
 * Defines map event flags, the handler signature, and a disposable subscription with changeable
 * mask and Enabled state.
 */
using System;

namespace Elnerex.MmExcel.Core {
    // Keep in sync with Elnerex.WorkPublisher.Core.MapEvents.
    [Flags]
    enum MapEvents {
        /// <summary>
        /// Each value is a single bit, so events combine with OR: MapOpened | MapClosed gives 0x50.
        /// </summary>
        MapAdded = 0x8,
        MapOpened = 0x10,
        MapClosed = 0x40,
        MapActivated = 0x80,
        MapDeactivated = 0x100,
        MapReadOnlyChanged = 0x800000,
    }

    delegate void MapEventHandler(MapEvents mapEvent, bool isBefore, IDisposable eventSource);

    interface IMapEvent : IDisposable {
        event MapEventHandler Event;
        MapEvents Mask { get; set; }
        bool Enabled { get; set; }
    }
}
