/*
 * Wraps host map objects other than topics (relationships, boundaries, background objects and
 * custom attributes) behind the library's interfaces. The relationship and boundary wrappers also
 * keep the MapController, so any topic they hand out is a TopicController bound to the same map.
 * Delete removes the object from the map and reports true. Dispose releases the host reference and
 * clears the field; after that IsValid reads false and the other members must not be used.
 */
using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.AddInLibrary.Controllers
{
    /// <summary>
    /// A relationship of the map and its callout topics.
    /// </summary>
    class RelationshipController : IRelationship
    {
        /// <summary>
        /// Not readonly because Dispose clears it; IsValid relies on that null check.
        /// </summary>
        private MindManager.Interop.Relationship m_relationship;
        private readonly MapController m_map;

        internal RelationshipController(MindManager.Interop.Relationship relationship, MapController map)
        {
            m_relationship = relationship;
            m_map = map;
        }

        public string Id => m_relationship.Guid;
        public bool IsValid => m_relationship != null && m_relationship.IsValid;
        public MapObjectType MapObjectType => MapObjectType.Relationship;

        /// <summary>
        /// The callouts are wrapped and copied into a list when read, so later edits to the
        /// relationship don't change a result already returned.
        /// </summary>
        public IEnumerable<ITopicReader> AllCalloutTopics =>
            m_relationship.UnfilteredCalloutTopics.Cast<Topic>().Select(t => (ITopicReader)new TopicController(t, m_map)).ToList();

        public ITopicWriter CreateCallout(string text) => new TopicController(m_relationship.UnfilteredCalloutTopics.Add(text), m_map);

        /// <summary>
        /// Moves the topic (with its content and subtopics) to the callouts of the relationship.
        /// </summary>
        public bool AddCallout(ITopicReader topic)
        {
            // Only a TopicController carries a host topic; any other ITopicReader, or a topic that
            // is gone from the map, gives false and nothing moves.
            Topic source = (topic as TopicController)?.Topic;
            if (source == null || !source.IsValid)
                return false;
            // Passing Count + 1 as the position puts the topic after the current callouts. The
            // source is deleted only after the insert, because deleting it first would leave
            // nothing to insert.
            m_relationship.UnfilteredCalloutTopics.Insert(source, m_relationship.UnfilteredCalloutTopics.Count + 1);
            source.Delete();
            return true;
        }

        public bool Delete()
        {
            m_relationship.Delete();
            return true;
        }

        public void Dispose()
        {
            ComUtilities.Release(m_relationship);
            m_relationship = null;
        }
    }

    class BoundaryController : IBoundary
    {
        private Boundary m_boundary;
        private readonly MapController m_map;

        internal BoundaryController(Boundary boundary, MapController map)
        {
            m_boundary = boundary;
            m_map = map;
        }

        public string Id => m_boundary.Guid;
        public bool IsValid => m_boundary != null && m_boundary.IsValid;
        public MapObjectType MapObjectType => MapObjectType.Boundary;
        /// <summary>
        /// A boundary without a host topic gives null rather than a wrapper around nothing.
        /// </summary>
        public ITopicReader ParentTopic => m_boundary.Topic == null ? null : new TopicController(m_boundary.Topic, m_map);

        public bool Delete()
        {
            m_boundary.Delete();
            return true;
        }

        public void Dispose()
        {
            ComUtilities.Release(m_boundary);
            m_boundary = null;
        }
    }

    class BackgroundController : IBackgroundObject
    {
        private BackgroundObject m_background;

        internal BackgroundController(BackgroundObject background)
        {
            m_background = background;
        }

        public string Id => m_background.Guid;
        public bool IsValid => m_background != null && m_background.IsValid;
        public MapObjectType MapObjectType => MapObjectType.Background;
        /// <summary>
        /// A background object has no text; its id names it.
        /// </summary>
        public string Name => m_background.Guid;

        public bool Delete()
        {
            m_background.Delete();
            return true;
        }

        public void Dispose()
        {
            ComUtilities.Release(m_background);
            m_background = null;
        }
    }

    class AttributesController : IAttributes
    {
        private CustomAttributes m_attributes;

        internal AttributesController(CustomAttributes attributes)
        {
            m_attributes = attributes;
        }

        /// <summary>
        /// An attribute that is not set reads as null, so callers can tell it apart from one set to
        /// an empty string.
        /// </summary>
        public string GetValue(string name) => m_attributes.HasAttribute(name) ? m_attributes.GetAttributeValue(name) : null;

        public bool SetValue(string name, string value)
        {
            m_attributes.SetAttributeValue(name, value);
            return true;
        }

        public bool Delete(string name)
        {
            // The result says whether the attribute existed beforehand; the delete is called in
            // either case.
            bool had = m_attributes.HasAttribute(name);
            m_attributes.DeleteAttribute(name);
            return had;
        }

        public void Dispose()
        {
            ComUtilities.Release(m_attributes);
            m_attributes = null;
        }
    }
}
