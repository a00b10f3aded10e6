using System.Collections.Generic;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// A relationship between two map objects, with its callout topics.
    /// </summary>
    public interface IRelationship : IMapObject
    {
        IEnumerable<ITopicReader> AllCalloutTopics { get; }

        ITopicWriter CreateCallout(string text);
        bool AddCallout(ITopicReader topic);
    }
}
