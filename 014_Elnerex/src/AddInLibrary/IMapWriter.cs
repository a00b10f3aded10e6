using System;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary {
    /// <summary>
    /// Writing happens through transactions rather than directly on the map.
    /// </summary>
    public interface IMapWriter : IDisposable {
        bool Activate();

        /// <summary>
        /// A null name leaves the choice of transaction name to the implementation.
        /// </summary>
        ITransaction CreateTransaction(string transactionName = null);
        IAsyncTransaction CreateAsyncTransaction(string transactionName = null);

        ITopicWriter CreateFloatingTopic(string text);

        // Add a markers group; the result holds its new id.
        MarkersGroup AddIconGroup(string name);
        MarkersGroup AddTagGroup(string name);

        // Add a relationship or a task dependency between the objects Object1Id and Object2Id.
        // The result holds the new id; null when an end is not in the map.
        RelationshipInfo AddRelationship(RelationshipInfo relationship);
        RelationshipInfo AddDependency(RelationshipInfo dependency);

        // The map's attributes of a namespace (made when missing).
        IAttributes Attributes(string attributesNamespace);
    }
}
