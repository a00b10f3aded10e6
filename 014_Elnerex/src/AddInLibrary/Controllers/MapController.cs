using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Elnerex.AddInLibrary.Controllers
{
    /// <summary>
    /// A map of the host: reads its topics, groups and attributes, and writes into it. The topic,
    /// group and map objects it hands out are separate disposables. With ownDocument the host
    /// document is released on Dispose.
    /// </summary>
    public class MapController : IMapReader, IMapWriter
    {
        private Document m_document;
        private readonly bool m_ownDocument;

        public MapController(Document document, bool ownDocument)
        {
            m_document = document ?? throw new ArgumentNullException(nameof(document));
            m_ownDocument = ownDocument;
        }

        public ILogger Logger { get; set; }
        public ITempFileCollection TempCollection { get; set; }

        internal Document Document => m_document;

        public void Dispose()
        {
            if (m_ownDocument)
                ComUtilities.Release(m_document);
            m_document = null;
        }

        #region IMapReader

        public string Id => m_document.Guid;
        public string Name => m_document.Name;
        public string FullName => m_document.FullName;
        /// <summary>
        /// The folder relative links of the map start from: the map's own folder.
        /// </summary>
        public string HyperlinkBase => m_document.Path;
        public string CurrentHyperlinkBase =>
            string.IsNullOrEmpty(m_document.Properties.CurrentHyperlinkBase) ? m_document.FullName : m_document.Properties.CurrentHyperlinkBase;
        public bool Editable => m_document.IsEditable;
        public bool Flowchart => m_document.IsFlowchart;
        public bool TasksCostsVisible => m_document.TaskCostsVisible;

        public IEnumerable<string> IconsGroupsIds => MmUtils.GetMapMarkerIconsGroupsIds(m_document);
        public IEnumerable<string> TagsGroupsIds => MmUtils.GetMapMarkerTagsGroupsIds(m_document);

        public IEnumerable<MarkersGroup> IconsGroups => IconsGroupsIds.Select(id => ReadGroup(MmUtils.GetMapMarkerIconsGroup(m_document, id), id)).ToList();
        public IEnumerable<MarkersGroup> TagsGroups => TagsGroupsIds.Select(id => ReadGroup(MmUtils.GetMapMarkerTagsGroup(m_document, id), id)).ToList();

        public ITopicReader VisibleCentralTopic => new TopicController(m_document.CentralTopic, this);

        public IEnumerable<ITopicReader> FloatingTopics =>
            m_document.AllFloatingTopics.Cast<Topic>().Select(t => (ITopicReader)new TopicController(t, this)).ToList();

        public IEnumerable<ITopicReader> SelectedTopics =>
            m_document.Selection.Cast<object>().OfType<Topic>().Select(t => (ITopicReader)new TopicController(t, this)).ToList();

        public IGroupReader GetTagsGroup(string groupId) => CreateGroupReader(MmUtils.GetMapMarkerTagsGroup(m_document, groupId));
        public IGroupReader GetIconsGroup(string groupId) => CreateGroupReader(MmUtils.GetMapMarkerIconsGroup(m_document, groupId));
        public IGroupReader GetPrioritiesGroup() => CreateGroupReader(MmUtils.GetMapMarkerPrioritiesGroup(m_document));
        public IGroupReader GetProgressGroup() => CreateGroupReader(MmUtils.GetMapMarkerProgressGroup(m_document));

        /// <summary>
        /// The host's picture of a marker (PNG), or null when the group or topic has no such marker.
        /// </summary>
        public Stream GetGroupIconImage(string groupId, string iconSignature) =>
            MarkerImage(MmUtils.GetMapMarkerIconsGroup(m_document, groupId), m => m.Icon != null && MmUtils.GetIconUniversalSignature(m) == iconSignature);

        public Stream GetTopicIconImage(string topicId, string iconSignature)
        {
            Topic topic = string.IsNullOrEmpty(topicId) ? null : m_document.FindByGuid(topicId) as Topic;
            return ImageStream(topic?.Icons.FirstOrDefault(i => MmUtils.GetIconUniversalSignature(i) == iconSignature)?.Image);
        }

        public Stream GetProgressIconImage(int progress) =>
            MarkerImage(MmUtils.GetMapMarkerProgressGroup(m_document), m => m.Percentage?.Percentage == progress);

        public Stream GetPriorityIconImage(Priority priority) =>
            MarkerImage(MmUtils.GetMapMarkerPrioritiesGroup(m_document), m => m.Priority?.Priority == MmUtils.ToPriority(priority));

        /// <summary>
        /// The topic, relationship, boundary or background object of that id, or null.
        /// </summary>
        public IMapObject FindMapObject(string id)
        {
            DocumentObject found = string.IsNullOrEmpty(id) ? null : m_document.FindByGuid(id);
            switch (found)
            {
                case Topic topic: return new TopicController(topic, this);
                case MindManager.Interop.Relationship relationship: return new RelationshipController(relationship, this);
                case Boundary boundary: return new BoundaryController(boundary, this);
                case BackgroundObject background: return new BackgroundController(background);
                default: return null;
            }
        }

        public ITopicReader FindTopic(string id) => FindMapObject(id) as ITopicReader;

        /// <summary>
        /// The map's attributes of the namespace, or null when the map has none there.
        /// </summary>
        public IAttributes FindAttributes(string attributesNamespace) =>
            m_document.HasAttributesNamespace(attributesNamespace) ? Attributes(attributesNamespace) : null;

        #endregion

        #region IMapWriter

        public bool Activate()
        {
            m_document.Activate();
            return true;
        }

        public ITransaction CreateTransaction(string transactionName = null) =>
            new Transaction(this, transactionName ?? string.Empty) { Logger = Logger };

        public IAsyncTransaction CreateAsyncTransaction(string transactionName = null) =>
            new AsyncTransaction(this, transactionName ?? string.Empty) { Logger = Logger };

        public ITopicWriter CreateFloatingTopic(string text) => new TopicController(m_document.AddFloatingTopic(text), this);

        public MarkersGroup AddIconGroup(string name)
        {
            MapMarkerGroup group = m_document.MapMarkerGroups.AddIconMarkerGroup(name);
            return ReadGroup(group, group.GroupId);
        }

        public MarkersGroup AddTagGroup(string name)
        {
            MapMarkerGroup group = m_document.MapMarkerGroups.AddTextLabelMarkerGroup(name);
            return ReadGroup(group, group.GroupId);
        }

        /// <summary>
        /// Adds a relationship from Object1Id to Object2Id, with a callout holding Name when it has
        /// one. Null when either end is not in the map.
        /// </summary>
        public RelationshipInfo AddRelationship(RelationshipInfo relationship) => Connect(relationship, false);

        /// <summary>
        /// Adds a task dependency of Object2Id on Object1Id (of the type a Dependency names).
        /// </summary>
        public RelationshipInfo AddDependency(RelationshipInfo dependency) => Connect(dependency, true);

        public IAttributes Attributes(string attributesNamespace) => new AttributesController(m_document[attributesNamespace]);

        #endregion

        #region Implementation

        /// <summary>
        /// The text that names a map object: a topic's text, or the text of a boundary's topic.
        /// </summary>
        internal static string ObjectText(DocumentObject mapObject)
        {
            switch (mapObject)
            {
                case Topic topic: return topic.Text;
                case Boundary boundary: return boundary.Topic?.Text ?? string.Empty;
                default: return string.Empty;
            }
        }

        /// <summary>
        /// The id of the icons group that holds a marker of the icon; empty for the map's single
        /// icons and for icons of no group.
        /// </summary>
        internal string FindIconGroupId(MindManager.Interop.Icon icon)
        {
            string signature = MmUtils.GetIconUniversalSignature(icon);
            foreach (string groupId in IconsGroupsIds.Where(id => !string.IsNullOrEmpty(id)))
            {
                using (var reader = GetIconsGroup(groupId))
                {
                    if (reader != null && reader.Markers.OfType<IconMarker>().Any(m => m.Signature == signature))
                        return groupId;
                }
            }
            return string.Empty;
        }

        private RelationshipInfo Connect(RelationshipInfo info, bool dependency)
        {
            DocumentObject from = string.IsNullOrEmpty(info?.Object1Id) ? null : m_document.FindByGuid(info.Object1Id);
            DocumentObject to = string.IsNullOrEmpty(info?.Object2Id) ? null : m_document.FindByGuid(info.Object2Id);
            if (from == null || to == null)
                return null;

            MindManager.Interop.Relationship relationship = m_document.AddRelationship(from, to);
            if (dependency)
            {
                relationship.IsDependency = true;
                // The model's dependency types follow the host's order (see TaskDependency).
                relationship.DependencyType = (MmDependencyType)((info as TopicData.TaskInfo.Dependency)?.Type ?? TaskDependency.FinishToStart);
            }
            if (!string.IsNullOrEmpty(info.Name))
                relationship.UnfilteredCalloutTopics.Add(info.Name);

            return new RelationshipInfo { Id = relationship.Guid, Name = info.Name ?? string.Empty, Object1Id = from.Guid, Object2Id = to.Guid };
        }

        private static MarkersGroup ReadGroup(MapMarkerGroup group, string id)
        {
            try
            {
                return group == null ? null : new MarkersGroup { Id = id, Name = group.Name };
            }
            finally
            {
                ComUtilities.Release(group);
            }
        }

        private static GroupReader CreateGroupReader(MapMarkerGroup group) => group == null ? null : new GroupReader(group);

        private static Stream MarkerImage(MapMarkerGroup group, Func<MapMarker, bool> match)
        {
            try
            {
                return ImageStream(group?.Cast<MapMarker>().FirstOrDefault(match)?.Image);
            }
            finally
            {
                ComUtilities.Release(group);
            }
        }

        private static Stream ImageStream(byte[] image) => image == null ? null : new MemoryStream(image);

        #endregion
    }
}
