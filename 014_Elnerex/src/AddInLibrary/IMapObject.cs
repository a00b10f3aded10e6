using System;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// Any object of a map that has an id: a topic, a relationship, a boundary or the background.
    /// Dispose releases the host object, not the map object itself; Delete removes it from the map.
    /// </summary>
    public interface IMapObject : IDisposable
    {
        string Id { get; }
        bool IsValid { get; }
        MapObjectType MapObjectType { get; }

        bool Delete();
    }

    public interface IBackgroundObject : IMapObject
    {
        string Name { get; }
    }

    public interface IBoundary : IMapObject
    {
        ITopicReader ParentTopic { get; }
    }
}
